' Represents a purchase invoice line that is posted to a general-ledger account. Instances come
' only from the shared factory methods, which go through the CSLA child data portal to the
' Child_Create and Child_Fetch handlers. Those handlers set the line type to GL, copy quantities
' or read the account id, and then pass the rest of the work to the base class. Saving and
' deleting are delegated to the base OnInsertUpdate and OnDeleteSelf with the parent invoice. A
' change of Account first validates the account and then updates the dependent properties, in that
' priority order.
Imports Csla
Imports Calvefen.Vision.Platform.CentralData.AnalysisCodes
Imports Calvefen.Vision.Platform.CentralData.Extensibility
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Security


Namespace Creditors.Transaction

#Region " GL Invoice Line "

    ''' <summary>
    ''' Purchase invoice line for a GL account
    ''' </summary>
    <Serializable()> Public NotInheritable Class GLPurchaseInvoiceLine
        Inherits PurchaseInvoiceLine
        Implements IAccountDetail

#Region " Business Methods "

        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' Details are looked up in the shared detail cache by the current Account id, so
                ' each read follows whatever account is set on the line at that moment.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Me.Account)
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Location can never be written on a GL line; every other property falls back to the
            ' base class permission check.
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are registered first, so the two account rules below are added to them
            ' rather than replacing them.
            MyBase.AddBusinessRules()
            ' add rule set for GL line
            ValidationRules.AddRule(Of GLPurchaseInvoiceLine)(AddressOf ValidateGLAccount, _AccountProperty, 0)
            ' Priority 1 runs after ValidateGLAccount at priority 0, so related properties are
            ' updated only after the account has been checked.
            ValidationRules.AddRule(Of GLPurchaseInvoiceLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
        End Sub

#End Region

#Region "  Create  "

        Protected Sub New()
            ' require use of factory methods
            MyBase.New()
        End Sub

#End Region

#Region "  Fetch  "

        ' Factory method for loading from DR
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As GLPurchaseInvoiceLine
            ' The GL type is passed explicitly so that Child_Fetch can forward it to the base
            ' OnFetch.
            Return DataPortal.FetchChild(Of GLPurchaseInvoiceLine)(edr, Enumerations.PurchaseLineType.GL, currencyDetails)
        End Function

#End Region

#Region " Create "

        Protected Friend Shared Function NewObject() As GLPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of GLPurchaseInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As GLPurchaseInvoiceLine
            ' Builds a GL line from any other purchase transaction line through
            ' Child_Create(source).
            Return DataPortal.CreateChild(Of GLPurchaseInvoiceLine)(source)
        End Function

#End Region

#Region " Child Data Access "

        Private Overloads Sub Child_Create()
            ' Initialise defaults required by this
            Me.LoadProperty(Of PurchaseLineType)(_AccountTypeProperty, Enumerations.PurchaseLineType.GL)

            ' Load defaults
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As IPurchaseTransactionLine)

            ' LoadProperty sets values without running rules or authorisation checks. The type and
            ' the three quantities are set here, and the base class copies the remaining values
            ' from source.
            Me.LoadProperty(Of PurchaseLineType)(_AccountTypeProperty, Enumerations.PurchaseLineType.GL)
            Me.LoadProperty(Of Decimal)(_QuantityInvoiceProperty, source.QuantityInvoice)
            Me.LoadProperty(Of Decimal)(_QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(Of Decimal)(_QuantityOrderProperty, source.QuantityOrder)

            ' Transfer values from Source object
            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

            With edr
                ' Only the account id is read here; the base OnFetch reads the other columns using
                ' the line type and currency details.
                Me.LoadProperty(Of Integer)(_AccountProperty, .GetInteger("AccountId"))
            End With

            OnFetch(edr, accountType, currencyDetails)

        End Sub

        Private Overloads Sub Child_Insert(parent As PurchaseInvoice, IsPosted As Boolean)
            ' Insert and update share the same base routine, and IsPosted is passed through
            ' unchanged.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As PurchaseInvoice, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As PurchaseInvoice, IsPosted As Boolean)
            ' Only the parent invoice is passed on to the base delete.
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

#End Region


End Namespace
