' Collects the settings for an automatic supplier payment run, loads the matching payable items
' into SourceList, and turns the included items into one cashbook of credit lines. A caller sets
' the filter properties and calls BuildAutomaticPaymentWizardList; after that, any change to
' another property clears SourceList so stale rows cannot be saved. CreateCashbook can be called
' on its own to build an unsaved cashbook for a preview. Save first sets _UpdateSourceList, and
' the data portal insert or update then runs DoInsertUpdate, which builds the cashbook from that
' list, saves it in a transaction scope and records its Id in CashBookId. Bank account details are
' cached lazily and drive validation, EFT defaults and write permissions.
Imports Calvefen.Vision.Platform.ErrorHandling
Imports System.Security.Principal
Imports System.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla

Namespace Cashbook.Transaction

''' <summary>
''' Editable root object that holds the wizard's settings. It also supplies a fixed description and
''' its Id through ILockableObject.
''' </summary>
<Serializable()> Public Class AutomaticPaymentWizard
    Inherits CalvefenGeneralBusinessBase(Of AutomaticPaymentWizard)

    Implements ILockableObject

#Region " Business Methods "

    ''' <summary>
    ''' Holds only the rows to be written during a Save. Both Save overloads fill it before
    ''' MyBase.Save and clear it on the returned object afterwards, and DoInsertUpdate reads it
    ''' through UpdateSourceList.
    ''' </summary>
    Private _UpdateSourceList As List(Of AutomaticPaymentWizardInfo) = Nothing
    Private ReadOnly Property UpdateSourceList() As List(Of AutomaticPaymentWizardInfo)
        Get
            Return _UpdateSourceList
        End Get
    End Property

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
     RegisterProperty(Of Integer)(Function(c) c.Id)
    <Required()> _
    Public Property BankAccount() As Integer
        Get
            Return GetProperty(_BankAccountProperty)
        End Get
        Set(value As Integer)
            SetProperty(_BankAccountProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankAccount)

    ''' <summary>
    ''' Lazily cached details of the selected bank account. Validation, AllowEFT and
    ''' CanWriteProperty all read them.
    ''' </summary>
    Private ReadOnly Property BankDetails() As BankAccountDetailInfo
        Get
            ' Reloads when nothing is cached or the cached Id no longer matches BankAccount. For
            ' example, details cached for account 3 are reloaded once BankAccount becomes 7.
            ' LoadProperty does not raise a property change, so the reload does not clear
            ' SourceList.
            If Not FieldManager.FieldExists(_BankDetailsProperty) OrElse GetProperty(_BankDetailsProperty).Id <> BankAccount Then
                LoadProperty(_BankDetailsProperty, BankAccountDetailInfo.GetObject(BankAccount))
            End If

            Return GetProperty(_BankDetailsProperty)
        End Get
    End Property
    Private Shared ReadOnly _BankDetailsProperty As PropertyInfo(Of BankAccountDetailInfo) = RegisterProperty(Of BankAccountDetailInfo)(Function(c) c.BankDetails)

    <Required()> _
    Public Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

    Public Property UseElectronicPayment() As UseElectronicPayments
        Get
            Return GetProperty(_UseElectronicPaymentProperty)
        End Get
        Set(value As UseElectronicPayments)
            SetProperty(_UseElectronicPaymentProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _UseElectronicPaymentProperty As PropertyInfo(Of UseElectronicPayments) = RegisterProperty(Of UseElectronicPayments)(Function(c) c.UseElectronicPayment)

    <Required()> _
    Public Property IncludeSuppliersWithoutTaxNumbers() As Boolean
        Get
            Return GetProperty(_IncludeSuppliersWithoutTaxNumbersProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeSuppliersWithoutTaxNumbersProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _IncludeSuppliersWithoutTaxNumbersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSuppliersWithoutTaxNumbers)

    <Required()> _
    Public Property IncludeSuppliersWithoutBankingDetails() As Boolean
        Get
            Return GetProperty(_IncludeSuppliersWithoutBankingDetailsProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeSuppliersWithoutBankingDetailsProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _IncludeSuppliersWithoutBankingDetailsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSuppliersWithoutBankingDetails)

    Public Property PromptPaymentDate() As Nullable(Of Date)
        Get
            Return GetProperty(_PromptPaymentDateProperty)
        End Get
        Set(value As Nullable(Of Date))
            SetProperty(_PromptPaymentDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _PromptPaymentDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.PromptPaymentDate)

    ''' <summary>
    ''' Copied unchanged onto every credit line that CreateCashbook creates.
    ''' </summary>
    <StringLength(25)> _
    Public Property GroupReference() As String
        Get
            Return GetProperty(_GroupReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_GroupReferenceProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupReference)

    ''' <summary>
    ''' Set only in DoInsertUpdate, from the Id of the cashbook that was saved.
    ''' </summary>
    Public ReadOnly Property CashBookId() As Integer
        Get
            Return GetProperty(_CashBookId)
        End Get
    End Property
    Private Shared ReadOnly _CashBookId As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CashBookId)


#Region "Source Properties"

    ''' <summary>
    ''' Copied to the cashbook only when auto-numbering is off. When it is on, CanWriteProperty
    ''' makes this read-only and DataPortal_Create fills it with the generator's default text.
    ''' </summary>
    <StringLength(25)> _
    <Required()> _
    Public Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_TransactionNumberProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.TransactionNumber)

    ''' <summary>
    ''' Reference for the first credit line. When IncrementalReference is set, each later new line
    ''' takes the next value derived from the previous one.
    ''' </summary>
    <Required()> _
    <StringLength(25)> _
    Public Property FirstReferenceNumber() As String
        Get
            Return GetProperty(_FirstReferenceNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_FirstReferenceNumberProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _FirstReferenceNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstReferenceNumber)

    Public Property IncrementalReference() As Boolean
        Get
            Return GetProperty(_IncrementalReferenceProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncrementalReferenceProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _IncrementalReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementalReference)

    <Required()> _
    Public Property DueByDate() As Date
        Get
            Return GetProperty(_DueByDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_DueByDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _DueByDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DueByDate)

    ''' <summary>
    ''' Suppliers, Groups and SortCodes are passed unchanged to
    ''' AutomaticPaymentWizardInfoList.GetList, and DataPortal_Create gives each of them a default.
    ''' </summary>
    <Required()> _
    Public Property Suppliers() As String
        Get
            Return GetProperty(_SuppliersProperty)
        End Get
        Set(value As String)
            SetProperty(_SuppliersProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)

    <Required()> _
    Public Property Groups() As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)

    <Required()> _
    Public Property SortCodes() As String
        Get
            Return GetProperty(_SortCodesProperty)
        End Get
        Set(value As String)
            SetProperty(_SortCodesProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)

    ''' <summary>
    ''' Filled by BuildAutomaticPaymentWizardList and set back to Nothing by OnPropertyChanged
    ''' whenever any other property changes.
    ''' </summary>
    Public ReadOnly Property SourceList() As AutomaticPaymentWizardInfoList
        Get
            Return GetProperty(_SourceListProperty)
        End Get
    End Property
    Private Shared ReadOnly _SourceListProperty As PropertyInfo(Of AutomaticPaymentWizardInfoList) = RegisterProperty(Of AutomaticPaymentWizardInfoList)(Function(c) c.SourceList)

#End Region

#End Region

#Region "Security Checks"
    ''' <summary>
    ''' Returns the result of CanAccess, so a user who passes that check skips the base class's
    ''' security checks on this object.
    ''' </summary>
    Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
        Get
            Return CanAccess()
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Save the current object ensuring the source list is filtered to only those items to be updated.
    ''' </summary>
    ''' <param name="SourceList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Save(ByVal SourceList As List(Of AutomaticPaymentWizardInfo)) As AutomaticPaymentWizard
        'Include only
        _UpdateSourceList = SourceList.Where(Function(obj) obj.Include).ToList()
        ' The list filtered above keeps the caller's order, unlike the parameterless overload,
        ' which sorts by Id. MyBase.Save then reaches DoInsertUpdate, which reads the list.
        Dim AutomaticPaymentWizard = MyBase.Save()
        ' Clears the field on the returned object so the row list is not carried on after the
        ' save.
        AutomaticPaymentWizard._UpdateSourceList = Nothing
        Return AutomaticPaymentWizard
    End Function

    ''' <summary>
    ''' Uses the object's own SourceList, keeping only included rows ordered by Id, so that the
    ''' cashbook lines are added in that order.
    ''' </summary>
    Public Overloads Overrides Function Save() As AutomaticPaymentWizard
        'Persist to the update list in the same sort order as the main list, This will ensure
        'transaction are built as per the users interface viewpoint
        _UpdateSourceList = (From obj In SourceList Where obj.Include = True Select obj Order By obj.Id).ToList
        Dim AutomaticPaymentWizard = MyBase.Save()
        AutomaticPaymentWizard._UpdateSourceList = Nothing
        Return AutomaticPaymentWizard
    End Function

    ''' <summary>
    ''' Create cashbook from list, does not save transactions
    ''' </summary>
    ''' <param name="sourceList">list of info objects to process</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateCashbook(ByVal sourceList As List(Of AutomaticPaymentWizardInfo)) As Cashbook
        ' A null list throws before any filtering is done. DoInsertUpdate therefore fails this way
        ' if Save did not set UpdateSourceList first.
        If sourceList Is Nothing Then
            Throw New ArgumentNullException("sourceList")
        End If
        'Filter out any objects not included
        sourceList = sourceList.Where(Function(obj) obj.Include).ToList()

        ' Builds a new cashbook in memory only. Nothing is saved here, so a preview can discard
        ' the result.
        Dim newCashbook As Cashbook = Cashbook.NewObject(Nothing, True, False)
        ' Maps an account Id to its credit line, so the cashbook gets one line per Id. Further
        ' rows with the same Id add offsets to that existing line.
        Dim offsets As New Dictionary(Of Integer, CashbookLineCR)
        newCashbook.BankAccount = BankAccount
        ' When the auto generator numbers cashbooks, the cashbook keeps its own number and the
        ' wizard's TransactionNumber is ignored.
        If Not TransactionAutoNumber.UseAutoGenerator(GetType(Cashbook)) Then
            newCashbook.TransactionNumber = Me.TransactionNumber
        End If

        newCashbook.Description = ""
        ' Payments are settled against specific offsets, which the loop marks one by one.
        newCashbook.OffsetMethod = OffsetMethod.ByOffset

        ' Trimmed once. The first new line uses this value as it stands.
        Dim NRN As String = FirstReferenceNumber.Trim
        Dim line As CashbookLineCR = Nothing
        For Each trn As AutomaticPaymentWizardInfo In sourceList
            ' A new line is created only the first time an Id appears. Any later row with that Id
            ' reuses the stored line and gets no new reference.
            If Not offsets.ContainsKey(trn.Id) Then
                line = newCashbook.Lines.AddNew(CashbookTransactionLineType.CR)
                line.Account = trn.Id
                line.Description = "Automatic Payment"
                line.TransactionDate = Me.TransactionDate

                ' Increments only when IncrementalReference is set and at least one line already
                ' exists. Trace: the first line gets FirstReferenceNumber, the second gets
                ' IncrementReferenceNumber of that value, and so on. When IncrementalReference is
                ' off, every line shares the first reference.
                NRN = GetNextReferenceNumber(NRN, Me.IncrementalReference AndAlso offsets.Count > 0)

                line.Reference = NRN
                line.GroupReference = Me.GroupReference

                offsets.Add(trn.Id, line)
            Else
                line = offsets(trn.Id)
            End If
            ' Expects the line's Offsets to already hold an entry with the row's TransactionId.
            ' First throws InvalidOperationException if no entry matches.
            Dim offset = line.Offsets.First(Function(c) c.TransactionId = trn.TransactionId)
            ' Marks the offset for processing and pays it the row's amount. With two rows on the
            ' same line, each one sets only its own offset.
            offset.Process = True
            offset.Amount = trn.Amount

            ' EFT is set only when the user chose Yes, the supplier has both a branch number and
            ' an account number, and the line allows EFT to be written. Otherwise EFT keeps the
            ' value the line already had.
            If UseElectronicPayment = UseElectronicPayments.Yes AndAlso _
                (Not String.IsNullOrEmpty(line.SupplierDetails.BankAccountBankBranchNumber) AndAlso _
                Not String.IsNullOrEmpty(line.SupplierDetails.BankAccountAccountNumber)) AndAlso line.CanWriteProperty("EFT") Then
                line.EFT = True
            End If

        Next
        ' Set before returning, so both a preview and DoInsertUpdate receive a cashbook whose
        ' security checks are bypassed.
        newCashbook.SetBypassSecurityChecks(True)
        Return newCashbook
    End Function

    ''' <summary>
    ''' TransactionNumber is read-only while cashbooks are auto-numbered, and UseElectronicPayment
    ''' is read-only for credit card bank accounts. All other properties follow the base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_TransactionNumberProperty.Name) AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(Cashbook)) Then
            Return False
        ElseIf propertyName.Equals(_UseElectronicPaymentProperty.Name) AndAlso BankDetails.IsCreditCard Then
            'EFT not available on credit card bank accounts
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    ''' <summary>
    ''' Any change to another property discards SourceList, because the loaded rows no longer match
    ''' the filter. Changes to SourceList itself are left alone so the list is not wiped by its own
    ''' notification.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        MyBase.OnPropertyChanged(propertyName)
        If Not propertyName.Equals(_SourceListProperty.Name) Then
            SetProperty(_SourceListProperty, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Edits to the list or its rows are reported as a SourceList change. The name check in
    ''' OnPropertyChanged then keeps the list from being cleared.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If TypeOf e.ChildObject Is AutomaticPaymentWizardInfoList OrElse TypeOf e.ChildObject Is AutomaticPaymentWizardInfo Then
            PropertyHasChanged(_SourceListProperty.Name)
        End If

    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Date, turnover year, duplicate number, bank account and reference rules are attached to the
    ''' properties they validate.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of AutomaticPaymentWizard)(AddressOf ValidTransactionDate, _TransactionDateProperty)
        ValidationRules.AddRule(Of AutomaticPaymentWizard)(AddressOf ValidTurnoverYear, _TransactionDateProperty)
        ' Checks TransactionNumber against existing cashbook numbers, using the table and columns
        ' named in the arguments, at priority 5.
        ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cb].[Cashbook]", "CashbookNumber", "CashbookId", Nothing), 5)
        ValidationRules.AddRule(Of AutomaticPaymentWizard)(AddressOf ValidBankAccount, _BankAccountProperty)
        ValidationRules.AddRule(Of AutomaticPaymentWizard)(AddressOf ValidFirstReferenceNumber, _FirstReferenceNumberProperty)

        ' Changing IncrementalReference re-runs the FirstReferenceNumber rules, because whether
        ' the last character must be numeric depends on it.
        ValidationRules.AddDependentProperty(_IncrementalReferenceProperty, _FirstReferenceNumberProperty)

        ' Attached to BankAccount, so choosing another account re-evaluates the
        ' UseElectronicPayment default.
        ValidationRules.AddRule(Of AutomaticPaymentWizard)(AddressOf AllowEFT, _BankAccountProperty)
    End Sub

    ''' <summary>
    ''' Checks in order that the account is valid, active and in the user's default currency. The
    ''' first failure sets the message and stops the checks.
    ''' </summary>
    Private Shared Function ValidBankAccount(target As AutomaticPaymentWizard, e As Csla.Validation.RuleArgs) As Boolean
        If Not target.BankDetails.IsValid Then
            e.Description = "Bank Account is not valid"
            Return False
        End If
        If Not target.BankDetails.Active Then
            e.Description = "Bank Account is not active"
            Return False
        End If
        If target.BankDetails.Currency.Id <> UserDefaultManager.GetManager.CM.Currency.Id Then
            e.Description = "Bank Account cannot be a foreign currency account"
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Never fails; it only adjusts UseElectronicPayment through LoadProperty, which does not clear
    ''' SourceList. The OnChange branch runs second, so on a change its result is the value that
    ''' stands.
    ''' </summary>
    Private Shared Function AllowEFT(target As AutomaticPaymentWizard, e As Csla.Validation.RuleArgs) As Boolean
        If Not target.BankDetails.EFTAllowed Then
            target.LoadProperty(_UseElectronicPaymentProperty, UseElectronicPayments.No)
        End If

        If target.RuleState = Validation.ValidationRuleState.OnChange Then
            If target.BankDetails.FileLayout.IsValid Then
                target.LoadProperty(_UseElectronicPaymentProperty, UseElectronicPayments.Yes)
            Else
                target.LoadProperty(_UseElectronicPaymentProperty, UseElectronicPayments.No)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies only when IncrementalReference is set. Then "REF" or an empty value fails, while
    ''' "REF1" passes because its last character is numeric. When IncrementalReference is off, any
    ''' value passes.
    ''' </summary>
    Private Shared Function ValidFirstReferenceNumber(target As AutomaticPaymentWizard, e As Csla.Validation.RuleArgs) As Boolean
        If target.IncrementalReference Then
            If String.IsNullOrEmpty(target.FirstReferenceNumber) OrElse Not IsNumeric(target.FirstReferenceNumber.Last.ToString()) Then
                e.Description = "Last character must be numeric"
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Private, so instances come only through GetObject and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Checks access before creating. A user without access gets a SecurityException and no object.
    ''' </summary>
    Public Shared Function GetObject() As AutomaticPaymentWizard
        If Not CanAccess() Then
            Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(AutomaticPaymentWizard).Name))
        End If

        Return DataPortal.Create(Of AutomaticPaymentWizard)()
    End Function

    ''' <summary>
    ''' Loads defaults with LoadProperty, which raises no property change, and then calls the base
    ''' create.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

        LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        LoadProperty(_DueByDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

        LoadProperty(_PromptPaymentDateProperty, Nothing)
        LoadProperty(_SuppliersProperty, "-2")
        LoadProperty(_GroupsProperty, "-2")
        LoadProperty(_SortCodesProperty, "-2")
        LoadProperty(_UseElectronicPaymentProperty, UseElectronicPayments.No)


        LoadProperty(_IncludeSuppliersWithoutTaxNumbersProperty, True)
        LoadProperty(_IncludeSuppliersWithoutBankingDetailsProperty, True)

        LoadProperty(_FirstReferenceNumberProperty, String.Empty)
        LoadProperty(_IncrementalReferenceProperty, True)

        ' When auto-numbering is on, the number shows the generator's default text, since the real
        ' number is assigned elsewhere.
        If TransactionAutoNumber.UseAutoGenerator(GetType(Cashbook)) Then
            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
        End If

        MyBase.DataPortal_Create()
    End Sub


    ''' <summary>
    ''' Insert and update both run DoInsertUpdate inside a transaction scope with a 600-second
    ''' timeout, so a failed cashbook save rolls back as a whole.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Update()
        Call DoInsertUpdate()
    End Sub


    <Transactional(TransactionalTypes.TransactionScope, 600)>
    Protected Overrides Sub DataPortal_Insert()

        Call DoInsertUpdate()

    End Sub

    ''' <summary>
    ''' Builds the cashbook from UpdateSourceList through CreateCashbook, as the preview does; the
    ''' Save overloads must set the list first. It then saves the cashbook and records its Id.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Dim newCashbook As Cashbook = CreateCashbook(UpdateSourceList)
        ' Calls Save as typed on the base transaction class and keeps the returned instance, whose
        ' Id is recorded next.
        newCashbook = DirectCast(newCashbook, CalvefenTransactionBase(Of Cashbook, CashbookLineList, CashbookLine)).Save
        SetProperty(_CashBookId, newCashbook.Id)
    End Sub

    ''' <summary>
    ''' Returns the reference unchanged unless incrementNumber is set. The increment itself is done
    ''' by CommonCommands.IncrementReferenceNumber.
    ''' </summary>
    Private Function GetNextReferenceNumber(currentReferenceNumber As String, incrementNumber As Boolean) As String
        'ReferenceNumber
        If incrementNumber Then
            currentReferenceNumber = CommonCommands.IncrementReferenceNumber(currentReferenceNumber)
        End If
        Return currentReferenceNumber

    End Function

    ''' <summary>
    ''' Replaces SourceList with a fresh list built from the current filter properties. Setting it
    ''' this way does not clear it, because OnPropertyChanged skips SourceList.
    ''' </summary>
    Public Sub BuildAutomaticPaymentWizardList()
        SetProperty(_SourceListProperty, AutomaticPaymentWizardInfoList.GetList(DueByDate, Suppliers, Groups, SortCodes, PromptPaymentDate, IncludeSuppliersWithoutTaxNumbers, IncludeSuppliersWithoutBankingDetails))
    End Sub

#End Region

#Region " Enumarations "
    ''' <summary>
    ''' Values stored in UseElectronicPayment. CreateCashbook sets EFT only for Yes.
    ''' </summary>
    Public Enum UseElectronicPayments
        No = 0
        Yes = 1
    End Enum

#End Region

#Region " ILockableObject "


    Private ReadOnly Property Description() As String Implements ILockableObject.Description
        Get
            Return "Automatic Payment Wizard"
        End Get
    End Property

    Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property
#End Region


End Class
End Namespace
