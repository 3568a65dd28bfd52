' Represents one purchase line as a CSLA child business object: an account, a description, a
' tax-exclusive price, a tax code and a tax amount, all read-only to callers. Instances come only
' from GetObject, which goes through DataPortal.CreateChild to Child_Create, where every field is
' loaded and a new Id is assigned. The rules on the account and tax properties record broken
' rules, and GetInvalidAccount and GetInvalidTaxCode read those to build their messages. Code in
' the same assembly can shift the tax amount through AdjustTotal, and deletion is refused.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace RENBEVIK
''' <summary>
'''   Purchase Line Business Object
''' </summary>
<Serializable()> _
Public NotInheritable Class PurchaseLine
    Inherits CalvefenGeneralBusinessBase(Of PurchaseLine)

    ''' <summary>
    ''' Each field is loaded once in Child_Create; the public properties expose only getters.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)

    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = _
    RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.Account)

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.Description)

    Private Shared ReadOnly _ExclusivePriceProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.ExclusivePrice)

    Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Common.TaxCodeDetailInfo) = _
    RegisterProperty(Of Common.TaxCodeDetailInfo)(Function(c) c.Tax)

    Private Shared ReadOnly _TaxAmountProperty As PropertyInfo(Of Decimal) = _
    RegisterProperty(Of Decimal)(Function(c) c.TaxAmount)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property AccountCode As String
        Get
            Return Me.Account.Code
        End Get
    End Property

    Public ReadOnly Property Account As GeneralLedger.AccountDetailInfo
        Get
            Return GetProperty(_AccountProperty)
        End Get
    End Property

    <StringLength(100)> _
    Public ReadOnly Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property ExclusivePrice As Decimal
        Get
            Return GetProperty(_ExclusivePriceProperty)
        End Get
    End Property

    Public ReadOnly Property TaxCode As String
        Get
            ' A missing tax code gives an empty string instead of failing, matching ValidTaxCode,
            ' which accepts a line with no tax.
            Return If(Tax Is Nothing, "", Tax.Code)
        End Get
    End Property

    Public ReadOnly Property Tax As Common.TaxCodeDetailInfo
        Get
            Return GetProperty(_TaxProperty)
        End Get
    End Property

    Public ReadOnly Property TaxAmount As Decimal
        Get
            Return GetProperty(_TaxAmountProperty)
        End Get
    End Property

    Public ReadOnly Property Total As Decimal
        Get
            ' Derived rather than stored, so it follows any AdjustTotal change: ExclusivePrice 100
            ' and TaxAmount 15 give 115.
            Return ExclusivePrice + TaxAmount
        End Get
    End Property

    ''' <summary>
    ''' Only the tax amount moves, so the price stays fixed while Total shifts by Amount: TaxAmount
    ''' 15 with Amount -0.01 gives 14.99 and a Total of 114.99.
    ''' </summary>
    Friend Sub AdjustTotal(Amount As Decimal)
        LoadProperty(_TaxAmountProperty, TaxAmount + Amount)
    End Sub

    Public Function GetInvalidAccount() As String
        ' Returns text only when a broken rule is filed under the Account property name, naming
        ' the code if there is one and otherwise the Id: an empty code with Id 42 gives "Invalid
        ' Id: 42".
        Return If(Me.BrokenRulesCollection.Any(Function(obj) obj.Property = _AccountProperty.Name), _
                  If(Account.Code = "", String.Format("Invalid Id: {0}", Account.Id), String.Format("Invalid Code: {0}", Account.Code)), _
                  "")
    End Function

    Public Function GetInvalidTaxCode() As String
        ' The Tax null check is needed because ValidTaxCode passes for a missing tax, and AndAlso
        ' stops the dereference when there is no broken rule.
        Return If(Me.BrokenRulesCollection.Any(Function(obj) obj.Property = _TaxProperty.Name) AndAlso _
                  Tax IsNot Nothing, _
                  If(Tax.Code = "", String.Format("Invalid Id: {0}", Tax.Id), String.Format("Invalid Code: {0}", Tax.Code)), _
                  "")
    End Function


#Region " Validation "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Each rule is bound to one property, so a failure is recorded under that property's name,
        ' which the GetInvalid functions filter on.
        ValidationRules.AddRule(Of PurchaseLine)(AddressOf ValidateAccount, _AccountProperty)
        ValidationRules.AddRule(Of PurchaseLine)(AddressOf ValidTaxCode, _TaxProperty)

    End Sub

    Private Shared Function ValidateAccount(target As PurchaseLine, e As RuleArgs) As Boolean

        ' The checks run in order and stop at the first failure, so an inactive account that also
        ' disallows journals reports only that it is inactive.
        If Not target.Account.IsValid Then
            e.Description = "This account does not exist"
            Return False

        ElseIf Not target.Account.IsActive Then
            e.Description = "This account is inactive"
            Return False

        ElseIf Not target.Account.AllowJournal Then
            e.Description = "This account is not flagged for journal transactions"
            Return False

        End If

        Return True
    End Function

    Public Shared Function ValidTaxCode(target As PurchaseLine, e As RuleArgs) As Boolean

        ' A missing tax or an Id of 0 means no tax applies, and the rule passes.
        If target.Tax Is Nothing OrElse target.Tax.Id = 0 Then Return True

        ' The description is set before the result is known and is shown only if the rule fails:
        ' "Invalid" when the code is not valid, otherwise "Inactive" for a valid but inactive
        ' code.
        e.Description = String.Format("{0} {1}", _
                                  If(target.Tax.IsValid = False, "Invalid", "Inactive"), _
                                  e.PropertyName.ToFriendlyName())

        Return target.Tax.IsValid AndAlso target.Tax.Active

    End Function

#End Region

#Region " Permissions "

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Constructor "

    Public Shared Function GetObject(Account As GeneralLedger.AccountDetailInfo, _
                                     Description As String, _
                                     ExclusivePrice As Decimal, _
                                     TaxAmount As Decimal, _
                                     Tax As Common.TaxCodeDetailInfo) As PurchaseLine

        ' CreateChild routes these arguments in the same order to Child_Create.
        Return DataPortal.CreateChild(Of PurchaseLine)(Account, Description, ExclusivePrice, TaxAmount, Tax)

    End Function

    Private Sub New()
        ' require use of factory methods

        DisableIEditableObject = True
    End Sub

    Protected Shadows Sub Child_Create(Account As GeneralLedger.AccountDetailInfo, _
                                       Description As String, _
                                       ExclusivePrice As Decimal, _
                                       TaxAmount As Decimal, _
                                       Tax As Common.TaxCodeDetailInfo)

        ' The Id comes from GetNextId, so each line created gets its own value instead of one
        ' taken from the caller.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_AccountProperty, Account)
        LoadProperty(_DescriptionProperty, Description)
        LoadProperty(_ExclusivePriceProperty, ExclusivePrice)
        LoadProperty(_TaxAmountProperty, TaxAmount)
        LoadProperty(_TaxProperty, Tax)

        ' Called after every field is loaded, so the base sees the line's actual values.
        MyBase.Child_Create()

    End Sub

#End Region

#Region " Saving "

    Private Shadows Sub Child_Delete(criteria As SingleCriteria(Of PurchaseLine, Integer))

        ' Any delete through the data portal throws, so a purchase line cannot be removed this
        ' way.
        Throw New InvalidOperationException("Not allowed to delete records")

    End Sub

#End Region

End Class
End Namespace
