' Loads a read-only view of one bank account from [gl].[BankExpanded] in a single query, keyed by
' its account id, and exposes it through registered properties. GetObject sends the id through the
' data portal to DataPortal_Fetch. That method fills the scalar fields from the first matching row
' and keeps the currency and file layout ids in private fields. The linked account and currency
' objects are not fetched then: their getters load and store them on first use, so the first read
' of Active, EFTAllowed or ExchangeRate triggers a further lookup. When no row matches, IsValid
' stays False and every property keeps its default.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger
<Serializable()> _
Public NotInheritable Class BankAccountDetailInfo
    Inherits CalvefenReadOnlyBase(Of BankAccountDetailInfo)

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.Account)
    Public ReadOnly Property Account As AccountDetailInfo
        Get
            ' FieldExists is false until the first load, so AccountDetailInfo.GetObject runs once
            ' per instance and later reads return the stored object. The bank account's own Id is
            ' passed, so the linked account shares that id; on an instance with no fetched row
            ' that id is 0.
            If Not FieldManager.FieldExists(_AccountProperty) Then
                LoadProperty(_AccountProperty, AccountDetailInfo.GetObject(Id))
            End If

            Return GetProperty(_AccountProperty)
        End Get
    End Property

    Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)
    Public ReadOnly Property BankBranchNumber As String
        Get
            Return GetProperty(_BankBranchNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
    Public ReadOnly Property AccountNumber As String
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
    Public ReadOnly Property AccountName As String
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankName)
    Public ReadOnly Property BankName As String
        Get
            Return GetProperty(_BankNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BranchName)
    Public ReadOnly Property BranchName As String
        Get
            Return GetProperty(_BranchNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PayeeReference)
    Public ReadOnly Property PayeeReference As String
        Get
            Return GetProperty(_PayeeReferenceProperty)
        End Get
    End Property

    ''' <summary>
    ''' Copied from the fetched row and used only on the first read of Currency. It is a plain field
    ''' rather than a registered property.
    ''' </summary>
    Private _CurrencyId As Integer

    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Common.CurrencyDetailInfo) = RegisterProperty(Of Common.CurrencyDetailInfo)(Function(c) c.Currency)
    Public ReadOnly Property Currency As Common.CurrencyDetailInfo
        Get
            ' Loaded lazily like Account. EFTAllowed and ExchangeRate both go through here, so
            ' whichever runs first pays for the lookup.
            If Not FieldManager.FieldExists(_CurrencyProperty) Then
                LoadProperty(_CurrencyProperty, Common.CurrencyDetailInfo.GetObject(_CurrencyId))
            End If

            Return GetProperty(_CurrencyProperty)
        End Get
    End Property

    Private Shared ReadOnly _CurrencyValuationProperty As PropertyInfo(Of BankAccount.CurrencyValuationMethod) = RegisterProperty(Of BankAccount.CurrencyValuationMethod)(Function(c) c.CurrencyValuation)
    Public ReadOnly Property CurrencyValuation As BankAccount.CurrencyValuationMethod
        Get
            Return GetProperty(_CurrencyValuationProperty)
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            ' Reading Active forces the Account load if it has not happened yet.
            Return Account.IsActive
        End Get
    End Property

    ''' <summary>
    ''' Set only when DataPortal_Fetch finds a row. GetObject returns an object for an unknown id
    ''' rather than failing, so callers check this flag.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

    Private Shared ReadOnly _IsCreditCardProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCreditCard)
    Public ReadOnly Property IsCreditCard As Boolean
        Get
            Return GetProperty(_IsCreditCardProperty)
        End Get
    End Property

    ''' <summary>
    ''' Layout id from the fetched row. FileLayout looks it up in the shared DetailInfoCache on
    ''' every read instead of holding the object; with no fetched row it asks for id 0.
    ''' </summary>
    Private _FileLayoutId As Integer = 0
    Public ReadOnly Property FileLayout As Common.BankLayoutDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of Common.BankLayoutDetailInfo)(_FileLayoutId)
        End Get
    End Property

    Private Shared ReadOnly _FileLayoutFileNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileLayoutFileName)
    Public ReadOnly Property FileLayoutFileName As String
        Get
            Return GetProperty(_FileLayoutFileNameProperty)
        End Get
    End Property

    Private Shared ReadOnly _BankShortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankShortCode)
    Public ReadOnly Property BankShortCode As String
        Get
            Return GetProperty(_BankShortCodeProperty)
        End Get
    End Property

    Public ReadOnly Property EFTAllowed As Boolean
        Get
            ' AndAlso short-circuits left to right. A credit card account returns False without
            ' loading Currency, and Id > 0 rejects an instance with no fetched row before any
            ' currency lookup. Example: a non-card account with Id 15 gives False in a foreign
            ' currency and True in the base currency.
            Return (Not IsCreditCard) AndAlso Id > 0 AndAlso Currency.IsBaseCurrency
        End Get
    End Property

    Public ReadOnly Property ExchangeRate As Decimal
        Get
            ' The base currency always yields 1, whatever the valuation method. Otherwise Buy
            ' takes BuyRate, Average takes AverageRate, and every other method value falls through
            ' to SellRate.
            If Currency.IsBaseCurrency Then Return 1

            Select Case CurrencyValuation
                Case BankAccount.CurrencyValuationMethod.Buy
                    Return Currency.BuyRate
                Case BankAccount.CurrencyValuationMethod.Average
                    Return Currency.AverageRate
                Case Else
                    Return Currency.SellRate
            End Select
        End Get
    End Property

    Private Shared ReadOnly _NotesPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.NotesPresent)
    Public ReadOnly Property NotesPresent As Boolean
        Get
            Return GetProperty(_NotesPresentProperty)
        End Get
    End Property

    Private Shared ReadOnly _RemindersPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RemindersPresent)
    Public ReadOnly Property RemindersPresent As Boolean
        Get
            Return GetProperty(_RemindersPresentProperty)
        End Get
    End Property

    Private Sub New()
        MyBase.New()
    End Sub

    Public Shared Function GetObject(Id As Integer) As BankAccountDetailInfo
        ' Wraps the id in a SingleCriteria so the data portal routes the call to the matching
        ' DataPortal_Fetch overload.
        Return DataPortal.Fetch(Of BankAccountDetailInfo)(New SingleCriteria(Of BankAccountDetailInfo, Integer)(Id))
    End Function


    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BankAccountDetailInfo, Integer))
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand()
                cm.CommandType = CommandType.Text
                ' The table and column names are fixed text formatted into the statement; only the
                ' id travels as a parameter.
                cm.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AccountId", "[gl].[BankExpanded]", "AccountId")
                cm.Parameters.AddWithValue("@AccountId", criteria.Value)

                Using dr = New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cm.ExecuteReader())
                    With dr
                        ' Only the first row is read; any further rows for the same id are
                        ' ignored.
                        If .Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, .GetInteger("AccountId"))
                            LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                            LoadProperty(_BankNameProperty, .GetString("BankName"))
                            LoadProperty(_BranchNameProperty, .GetString("BranchName"))
                            LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                            LoadProperty(_AccountNameProperty, .GetString("AccountName"))
                            ' Kept raw so Currency can load the object later; _FileLayoutId below
                            ' is used the same way by FileLayout.
                            _CurrencyId = .GetInteger("CurrencyId")
                            LoadProperty(_CurrencyValuationProperty, .GetEnum(Of BankAccount.CurrencyValuationMethod)("CurrencyValuationMethodId"))
                            LoadProperty(_IsCreditCardProperty, .GetBoolean("IsCreditCard"))
                            _FileLayoutId = .GetInteger("BankLayoutId")
                            LoadProperty(_FileLayoutFileNameProperty, .GetString("FileName"))
                            LoadProperty(_BankShortCodeProperty, .GetString("BankShortCode"))
                            ' Only whether Notes is null matters, so an empty but non-null value
                            ' still counts as present. Likewise any non-zero ReminderCount, for
                            ' example 3, sets RemindersPresent.
                            LoadProperty(_NotesPresentProperty, Not .IsDBNull("Notes"))
                            LoadProperty(_RemindersPresentProperty, .GetInteger("ReminderCount") <> 0)
                        End If

                    End With
                End Using
            End Using
        End Using

    End Sub
End Class
End Namespace
