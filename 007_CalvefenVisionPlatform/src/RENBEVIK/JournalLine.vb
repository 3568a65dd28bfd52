' Holds one journal line built in memory: account, reference, description, a signed amount split
' into Debit and Credit, and an optional tax code with its amount. Lines are made only through the
' GetObject factories, which go through the data portal to Child_Create. Rules on the account and
' tax properties check that each referenced object exists and is usable. GetInvalidAccount and
' GetInvalidTaxCode turn those broken rules into short messages. Deleting a line through the data
' portal always throws.
Imports Csla
Imports Csla.Data

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace RENBEVIK
    <Serializable>
    Public NotInheritable Class JournalLine
        Inherits CalvefenGeneralBusinessBase(Of JournalLine)

#Region " Business Properties and Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Keeps the whole account detail object, so the account rule can read its IsValid,
        ''' IsActive and AllowJournal flags.
        ''' </summary>
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo)(Function(c) c.Account)
        ''' <summary>
        ''' Gets the code for the specified account.
        ''' </summary>
        Public ReadOnly Property AccountCode As String
            Get
                Return Account.Code
            End Get
        End Property

        Public ReadOnly Property Account As GeneralLedger.AccountDetailInfo
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <StringLength(25)> _
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <StringLength(50)> _
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCode As String
            Get
                ' Gives an empty string when the line has no tax code.
                Return If(Tax Is Nothing, "", Tax.Code)
            End Get
        End Property

        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Common.TaxCodeDetailInfo) = RegisterProperty(Of Common.TaxCodeDetailInfo)(Function(c) c.Tax)
        Public ReadOnly Property Tax As Common.TaxCodeDetailInfo
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TaxAmount)

        Public ReadOnly Property TaxAmount As Decimal
            Get
                Return GetProperty(_TaxAmountProperty)
            End Get
        End Property

#End Region

#Region " Convenience Methods to check broken rules "

        ''' <summary>
        ''' Returns the details of a broken account rule if exists.
        ''' </summary>
        Public Function GetInvalidAccount() As String

            ' Matches broken rules by the account property's name. When the account's Code is
            ' empty, the Id is shown instead, e.g. Code "" with Id 12 gives "Invalid Id: 12";
            ' otherwise it gives "Invalid Code: " followed by the code.
            If BrokenRulesCollection.Any(Function(obj) obj.Property = _AccountProperty.Name) Then
                Return If(Account.Code = "", String.Format("Invalid Id: {0}", Account.Id), String.Format("Invalid Code: {0}", Account.Code))
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Returns the details of a broken tax code rule if exists.
        ''' </summary>
        Public Function GetInvalidTaxCode() As String

            ' Same lookup for the tax property. A Nothing tax falls through to the empty result.
            If BrokenRulesCollection.Any(Function(obj) obj.Property = _TaxProperty.Name) Then
                If Not Tax Is Nothing Then
                    Return If(Tax.Code = "", String.Format("Invalid Id: {0}", Tax.Id), String.Format("Invalid Code: {0}", Tax.Code))
                End If
            End If
            Return ""

        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of JournalLine)(AddressOf ValidateAccount, _AccountProperty)
            ValidationRules.AddRule(Of JournalLine)(AddressOf ValidTaxCode, _TaxProperty)
        End Sub

        Private Shared Function ValidateAccount(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Checks run in this order and stop at the first failure: the account exists, then it
            ' is active, then it allows journal entries.
            If Not target.Account.IsValid Then
                e.Description = "This account does not exist"
                Return False
            End If
            If Not target.Account.IsActive Then
                e.Description = "This account is inactive"
                Return False
            End If
            If Not target.Account.AllowJournal Then
                e.Description = "This account is not flagged for journal transactions"
                Return False
            End If
            Return True
        End Function

        Public Shared Function ValidTaxCode(target As JournalLine, e As Csla.Validation.RuleArgs) As Boolean
            ' A missing tax code or one with Id 0 means the line carries no tax, so the rule
            ' passes.
            If target.Tax Is Nothing OrElse target.Tax.Id = 0 Then
                Return True
            End If
            ' The description is set before the result is known but is only reported when the rule
            ' fails. A tax code that exists but is inactive gets "Inactive", and one that does not
            ' exist gets "Invalid", followed by the property name passed through ToFriendlyName.
            e.Description = String.Format("{0} {1}",
                                              If(target.Tax.IsValid, "Inactive", "Invalid"),
                                              e.PropertyName.ToFriendlyName)
            Return target.Tax.IsValid AndAlso target.Tax.Active
        End Function

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' Adds nothing to the base check and passes the property name straight on.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds a line with no tax: TaxAmount 0 and Tax Nothing.
        ''' </summary>
        Public Shared Function GetObject(ByVal Account As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo, Reference As String, ByVal Description As String, ByVal Amount As Decimal) As JournalLine

            Return GetObject(Account, Reference, Description, Amount, 0, Nothing)

        End Function

        Public Shared Function GetObject(ByVal Account As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo, Reference As String, ByVal Description As String, ByVal Amount As Decimal, ByVal TaxAmount As Decimal, ByVal Tax As Common.TaxCodeDetailInfo) As JournalLine

            Return DataPortal.CreateChild(Of JournalLine)(Account, Reference, Description, Amount, TaxAmount, Tax)

        End Function

        Private Sub New()
            ' Turns off the IEditableObject edit-level handling that data binding would otherwise
            ' trigger on this child.
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Data Access "

        Protected Sub Child_Create(ByVal Account As Calvefen.Vision.Platform.GeneralLedger.AccountDetailInfo, Reference As String, ByVal Description As String, ByVal Amount As Decimal, ByVal TaxAmount As Decimal, ByVal Tax As Common.TaxCodeDetailInfo)
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_AccountProperty, Account)
            LoadProperty(_ReferenceProperty, Reference)
            LoadProperty(_DescriptionProperty, Description)
            ' The sign of Amount chooses the side: 150 gives Debit 150 and Credit 0, -150 gives
            ' Debit 0 and Credit 150, and 0 leaves both at 0.
            LoadProperty(_DebitProperty, If(Amount >= 0, Amount, 0))
            LoadProperty(_CreditProperty, If(Amount <= 0, -1 * Amount, 0))
            ' The tax amount is stored without its sign, e.g. -12.5 becomes 12.5; the side is
            ' shown only by Debit and Credit.
            LoadProperty(_TaxAmountProperty, Math.Abs(TaxAmount))
            LoadProperty(_TaxProperty, Tax)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Delete(criteria As SingleCriteria(Of JournalLine, Integer))
            ' Any delete of a line through the data portal throws, whatever the criteria.
            Throw New InvalidOperationException("Not allowed to delete records")
        End Sub

#End Region

    End Class

End Namespace
