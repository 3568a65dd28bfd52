' A general-ledger line on a sales return. It reuses the SalesReturnLine behaviour, sets the
' line's account type to GL when it is created, makes location and unit of measure read-only, and
' adds GL account rules. The shared factory methods go through the data portal to the matching
' Child_ handlers. Those handlers pass fetch, save and delete to the base OnFetch, OnInsertUpdate
' and OnDeleteSelf, along with the parent SalesReturn. Account details come from a shared cache
' keyed by the Account value.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Validations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Debtors.Transaction
    <Serializable()> _
    Public NotInheritable Class GLSalesReturnLine
        Inherits SalesReturnLine
        Implements Calvefen.Vision.Platform.GeneralLedger.Transaction.IAccountDetail

#Region " Properties "

        Public ReadOnly Property AccountDetails() As AccountDetailInfo Implements IAccountDetail.AccountDetails
            Get
                ' Looks up the cache on every read instead of storing the result, so the details
                ' follow whatever Account currently holds.
                Return DetailInfoCache.GetCache().GetObject(Of AccountDetailInfo)(Account)
            End Get
        End Property

#End Region

#Region " Business & Validation Rules "


        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Location and unit of measure can never be written on a GL line; any other property
            ' name falls through to the base class check.
            If propertyName.Equals(GLSalesReturnLine._LocationProperty.Name) Then Return False
            If propertyName.Equals(GLSalesReturnLine._UnitOfMeasureProperty.Name) Then Return False

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Rules on Account run in priority order: ValidateGLAccount at 0 runs before
        ''' UpdateGLRelatedProperties at 1, so related values change only after the account has been
        ''' checked.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            'Call base class (assigns any TransactionLineItem specific rules)
            MyBase.AddBusinessRules()    'BR set up in base class

            'GL Transaction Line Item,
            'Add specific rules
            'Rule for the Account property field: ValidateGLAccount
            ValidationRules.AddRule(AddressOf ValidateGLAccount, SalesLine(Of SalesReturnLine)._AccountProperty, 0)

            'Rule for update Related Property, occurs after validating account
            ValidationRules.AddRule(AddressOf UpdateGLRelatedProperties, SalesLine(Of SalesReturnLine)._AccountProperty, 1)


            ' A change to the exclusive charge, the inclusive charge or the tax code reruns
            ' UpdateUnitCost at priority 1.
            ValidationRules.AddRule(AddressOf UpdateUnitCost, SalesLine(Of SalesReturnLine)._UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(AddressOf UpdateUnitCost, SalesLine(Of SalesReturnLine)._UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(AddressOf UpdateUnitCost, SalesLine(Of SalesReturnLine)._TaxCodeProperty, 1)


        End Sub

#End Region

#Region " Factory Methods "
#Region " Constructors "

        ''' <summary>
        ''' Creates an instance of the <see cref="GLSalesReturnLine">GLSalesReturnLine</see> object.
        ''' </summary>
        ''' <remarks>Protected due to factory methods.</remarks>
        Protected Sub New()
            'Prevent direct creation
        End Sub

#End Region

#Region " Object Fetch "

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As GLSalesReturnLine

            ' Passes GL as the account type, which Child_Fetch receives as its AccountType
            ' argument.
            Return DataPortal.FetchChild(Of GLSalesReturnLine)(edr, _
                                                            Enumerations.SalesLineType.GL, currencyDetails)

        End Function

        Protected Friend Shared Function NewObject() As GLSalesReturnLine

            Return DataPortal.CreateChild(Of GLSalesReturnLine)()

        End Function

        Protected Friend Shared Function NewObject(ByVal source As Transaction.ISalesTransactionLine) As GLSalesReturnLine

            Return DataPortal.CreateChild(Of GLSalesReturnLine)(source)

        End Function
#End Region

#Region " Data Access "

        Private Sub Child_Create()

            ' LoadProperty sets the type without running property rules, and it is set before the
            ' base create so the base code already sees a GL line.
            LoadProperty(SalesLine(Of SalesReturnLine)._AccountTypeProperty, Enumerations.SalesLineType.GL)
            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As Transaction.ISalesTransactionLine)

            LoadProperty(SalesLine(Of SalesReturnLine)._AccountTypeProperty, Enumerations.SalesLineType.GL)
            ' Return and back-order quantities are copied here; the base Child_Create(source) is
            ' left to copy the rest of the source line.
            LoadProperty(SalesLine(Of SalesReturnLine)._QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(SalesLine(Of SalesReturnLine)._QuantityBackOrderProperty, source.QuantityBackOrder)

            MyBase.Child_Create(source)

        End Sub

        ''' <summary>
        ''' Shadows the base handler so a child fetch with these three arguments reaches this class
        ''' and then the shared OnFetch.
        ''' </summary>
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As Calvefen.Vision.Platform.Core.Enumerations.SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)

        End Sub

        'Child_Insert
        Private Shadows Sub Child_Insert(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

            ' Insert and update share OnInsertUpdate, which gets the parent return and the posted
            ' flag.
            OnInsertUpdate(parent, IsPosted)

        End Sub

        'Child_Update
        Private Shadows Sub Child_Update(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

            OnInsertUpdate(parent, IsPosted)

        End Sub

        'Child_DeleteSelf
        Private Shadows Sub Child_DeleteSelf(ByVal parent As SalesReturn, ByVal IsPosted As Boolean)

            ' Only the parent is passed to OnDeleteSelf; IsPosted is not used for deletes.
            OnDeleteSelf(parent)


        End Sub

#End Region

#End Region

    End Class
End Namespace
