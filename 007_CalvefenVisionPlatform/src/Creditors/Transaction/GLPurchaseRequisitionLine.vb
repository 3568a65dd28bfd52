' Represents a general-ledger account line on a purchase requisition, built on the shared
' requisition line class. The shared factory methods go through the CSLA data portal to the
' private Child_ methods. Those methods set the line type to GL and leave loading, saving and
' deleting to the base class. Account validation is registered ahead of the rule that refreshes
' account-derived values, and account details are read from a shared cache keyed by Account.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Creditors.Transaction
    <Serializable()>
    Public NotInheritable Class GLPurchaseRequisitionLine : Inherits PurchaseRequisitionLine : Implements IAccountDetail
        '================================================================================
        ' Csla Virtual Overrides
        '================================================================================
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location can never be written through the property setters on a GL line; values
            ' loaded with LoadProperty do not pass through this check.
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function
        '================================================================================
        ' Csla Virtual Overrides
        '================================================================================
        Protected Overrides Sub AddBusinessRules()
            ' Both rules below watch Account, and CSLA runs lower priority numbers first, so
            ' ValidateGLAccount at 0 runs before UpdateGLRelatedProperties at 1.
            MyBase.AddBusinessRules()

            ' DO BEFORE CALCULATIONS !!!!
            ValidationRules.AddRule(Of GLPurchaseRequisitionLine)(AddressOf ValidateGLAccount, _AccountProperty, 0)

            ' Do Calculations AFTER validation
            ValidationRules.AddRule(Of GLPurchaseRequisitionLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1) ' Before any calculations
        End Sub
        '================================================================================
        ' Csla Overrides
        '================================================================================
#Region " Data Access "
        Protected Sub New() ' Required by MobileFormatter
        End Sub
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As GLPurchaseRequisitionLine
            ' PurchaseLineType.GL reaches Child_Fetch as AccountType, so the base fetch always
            ' reads this line as GL.
            Return DataPortal.FetchChild(Of GLPurchaseRequisitionLine)(edr, PurchaseLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLPurchaseRequisitionLine
            Return DataPortal.CreateChild(Of GLPurchaseRequisitionLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As GLPurchaseRequisitionLine
            Return DataPortal.CreateChild(Of GLPurchaseRequisitionLine)(source)
        End Function

        ''' <summary>
        ''' The line type is loaded before the base create runs, so it is already set while the base
        ''' applies its defaults.
        ''' </summary>
        Private Sub Child_Create()
            ' Set defaults
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)

            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            ' Only quantity is copied from the source here; a GL line takes no location or unit of
            ' measure from it.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.GL)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                AccountType As PurchaseLineType,
                                currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As PurchaseRequisition)
            ' Insert and update share one base routine that is given the parent requisition.
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As PurchaseRequisition)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseRequisition)
            OnDeleteSelf(parent)
        End Sub
#End Region
        '================================================================================
        ' Interface Implementations
        '================================================================================
        Public ReadOnly Property AccountDetails As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' The account is looked up in the shared cache on every read, using the current
                ' Account value, so the result follows later account changes.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Me.Account)
            End Get
        End Property
    End Class
End Namespace
