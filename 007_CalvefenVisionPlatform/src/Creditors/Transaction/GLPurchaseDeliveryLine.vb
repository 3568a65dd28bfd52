' Represents a purchase delivery line of the GL type. It extends the shared delivery line, fixes
' its line type to GL and exposes the cached account details for its Account. The factory methods
' go through the CSLA child data portal, which calls the matching private Child_ method. The
' create paths set the line type before calling the base create, and fetch loads AccountId and
' then hands the rest of the row to the base OnFetch. Insert, update and delete all defer to base
' helpers and pass along the parent delivery.
Namespace Creditors.Transaction
    ''' <summary>
    ''' Summary description for GLPurchaseDeliveryLine
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class GLPurchaseDeliveryLine
        Inherits PurchaseDeliveryLine
        Implements Calvefen.Vision.Platform.GeneralLedger.Transaction.IAccountDetail

#Region "Internal Properties"

        Public ReadOnly Property AccountDetails() As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo Implements Calvefen.Vision.Platform.GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                ' Looks up the details in the shared detail cache, keyed by the current Account
                ' id, so the result follows any change to Account.
                Return Calvefen.Vision.Platform.Core.DetailInfoCache.GetCache().GetObject(Of Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property

#End Region

#Region "Override Methods"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location is never writable on a GL line, whatever the base would allow. Every other
            ' property falls back to the base permission check.
            If propertyName.Equals(PurchaseLine(Of PurchaseDeliveryLine)._LocationProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Constructor"

        Protected Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region "Override Methods"

        ''' <summary>
        ''' The base rules are registered first, then two rules on Account.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Account
            Me.ValidationRules.AddRule(Of GLPurchaseDeliveryLine)(AddressOf PurchaseLine(Of PurchaseDeliveryLine).ValidateGLAccount, _
                            PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, 0)

            ' The GL account check has priority 0 and this rule has priority 1, so the check runs
            ' before the related properties are updated.
            Me.ValidationRules.AddRule(Of GLPurchaseDeliveryLine)(AddressOf PurchaseLine(Of PurchaseDeliveryLine).UpdateGLRelatedProperties, _
                             PurchaseLine(Of PurchaseDeliveryLine)._AccountProperty, 1)
        End Sub

#End Region

#Region "Factory Methods"

        Protected Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As Common.CurrencyDetailInfo) As GLPurchaseDeliveryLine
            ' GL is passed as the account type here, so OnFetch receives it explicitly rather than
            ' reading it from the row.
            Return Csla.DataPortal.FetchChild(Of GLPurchaseDeliveryLine)(edr, Core.Enumerations.PurchaseLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLPurchaseDeliveryLine
            Return Csla.DataPortal.CreateChild(Of GLPurchaseDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As GLPurchaseDeliveryLine
            Return Csla.DataPortal.CreateChild(Of GLPurchaseDeliveryLine)(source)
        End Function

#End Region

#Region "Data Access"

        Private Overloads Sub Child_Create()
            ' The type is loaded before the base create so that the base initialisation already
            ' sees a GL line. LoadProperty sets it without running rules.
            Me.LoadProperty(_AccountTypeProperty, Core.Enumerations.PurchaseLineType.GL)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As IPurchaseTransactionLine)
            ' This path builds a GL line from another line, for example when a line changes type.
            ' The type and both quantities are set here, and the base copies the remaining shared
            ' values from the source.
            Me.LoadProperty(PurchaseDeliveryLine._AccountTypeProperty, Core.Enumerations.PurchaseLineType.GL)
            Me.LoadProperty(PurchaseDeliveryLine._QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(PurchaseDeliveryLine._QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, accountType As Calvefen.Vision.Platform.Core.Enumerations.PurchaseLineType, currencyDetails As Common.CurrencyDetailInfo)
            With edr
                ' AccountId is loaded directly, without rules, before the base OnFetch reads the
                ' other columns.
                Me.LoadProperty(_AccountProperty, .GetInteger("AccountId"))
            End With
            Me.OnFetch(edr, accountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As Transaction.PurchaseDelivery, IsPosted As Boolean)
            Me.OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As Transaction.PurchaseDelivery, IsPosted As Boolean)
            Me.OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' The IsPosted flag is not used on delete; only the parent delivery is passed on.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(parent As Transaction.PurchaseDelivery, IsPosted As Boolean)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class
End Namespace
