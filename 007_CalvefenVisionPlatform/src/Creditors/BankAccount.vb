Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
''' <summary>
''' Representing the Supplier Bank Account
''' </summary>
<Serializable()>
Public Class BankAccount
    Inherits CalvefenGeneralBusinessBase(Of BankAccount)
    Implements IBankAccount, ICloneAsNew


#Region "Constructors"

    ''' <summary>
    ''' The constructor is private, so instances come only from the data portal calls in GetObject:
    ''' CreateChild for a new account or FetchChild for a stored one.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        'Require use of factory methods
    End Sub

#End Region

#Region "Business Properties and Methods"

#Region "Properties"

    ''' <summary>
    ''' Id is set only from GetNextId, in Child_Create and again in CloneAsNew. Child_Fetch reads no
    ''' Id column, and DoInsertUpdate sends no Id: the stored row is keyed by the parent supplier's
    ''' Id instead.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The 50-character limit matches the one on BranchName and AccountName. The shorter
    ''' numeric-style fields below are capped at 25.
    ''' </summary>
    Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("BankName"))
    <Validation.StringLength(50)>
    Public Property BankName() As String Implements IBankAccount.BankName
        Get
            Return GetProperty(_BankNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_BankNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("BranchName"))
    <Validation.StringLength(50)>
    Public Property BranchName() As String Implements IBankAccount.BranchName
        Get
            Return GetProperty(_BranchNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_BranchNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Besides the 25-character limit, this value must pass CheckBSB, which AddBusinessRules
    ''' attaches at priority 10.
    ''' </summary>
    Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("BankBranchNumber"))
    <Validation.StringLength(25)>
    Public Property BankBranchNumber() As String Implements IBankAccount.BankBranchNumber
        Get
            Return GetProperty(_BankBranchNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_BankBranchNumberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Two attribute rules apply, and both must pass: at most 25 characters, and a match against
    ''' the shared AccountNumber pattern.
    ''' </summary>
    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AccountNumber"))
    <Validation.StringLength(25),
     Validation.RegularExpression(Validation.RegExPatterns.AccountNumber)>
    Public Property AccountNumber() As String Implements IBankAccount.AccountNumber
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AccountNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("AccountName"))
    <Validation.StringLength(50)>
    Public Property AccountName() As String Implements IBankAccount.AccountName
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AccountNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' PayeeReference, IBAN and SWIFT implement no IBankAccount member. Code that holds only the
    ''' interface cannot reach them.
    ''' </summary>
    Private Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PayeeReference"))
    <Validation.StringLength(25)>
    Public Property PayeeReference() As String
        Get
            Return GetProperty(_PayeeReferenceProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PayeeReferenceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The 34-character cap bounds the length. ValidIBAN, added in AddBusinessRules, checks the
    ''' content.
    ''' </summary>
    Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("IBAN"))
    ''' <summary>
    ''' Gets or sets the <see cref="IBAN" /> value of this
    ''' Bank Account.
    ''' </summary>
    ''' <value>A <see cref="System.String" /> value.</value>
    <Validation.StringLength(34)>
    Public Property IBAN() As String
        Get
            Return GetProperty(_IBANProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_IBANProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The 11-character cap bounds the length. ValidSWIFT, added in AddBusinessRules, checks the
    ''' content.
    ''' </summary>
    Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("SWIFT"))
    ''' <summary>
    ''' Gets or sets the <see cref="SWIFT" /> value of this
    ''' Bank Account.
    ''' </summary>
    ''' <value>A <see cref="System.String" /> value.</value>
    <Validation.StringLength(11)>
    Public Property SWIFT() As String
        Get
            Return GetProperty(_SWIFTProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SWIFTProperty, value)
        End Set
    End Property

#End Region

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' The base rules are registered first, and these property rules are added on top.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The last argument of each AddRule call is the rule priority. Rules on a property run
        ' from the lowest priority up, so CheckBSB at 10 runs after the lower-priority rules on
        ' BankBranchNumber.
        ValidationRules.AddRule(AddressOf Vision.Platform.Validation.CommonRules.CheckBSB, _BankBranchNumberProperty, 10)
        With ValidationRules
            ' ValidIBAN and ValidSWIFT are given priority -1, so they run ahead of rules at the
            ' default priority on the same property.
            .AddRule(AddressOf Vision.Platform.Validation.CountryRules.ValidIBAN, _IBANProperty, -1)
            .AddRule(AddressOf Vision.Platform.Validation.CountryRules.ValidSWIFT, _SWIFTProperty, -1)
        End With

    End Sub

#End Region

#Region "Factory Methods - Child only"

    ''' <summary>
    ''' A parentId of zero or less means the supplier has no stored row yet, so a blank child is
    ''' created with a fresh Id. Any positive value loads that supplier's account. For example, 0
    ''' gives CreateChild, and 42 gives FetchChild, which reads rows with SupplierId = 42.
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer) As BankAccount
        If parentId <= 0 Then
            Return Csla.DataPortal.CreateChild(Of BankAccount)()
        Else
            Return Csla.DataPortal.FetchChild(Of BankAccount)(parentId)
        End If
    End Function

    Private Sub Child_Create()
        ' The Id is loaded before the base Child_Create runs. LoadProperty writes it without
        ' raising rules or marking the object dirty.
        LoadProperty(_IdProperty, GetNextId)
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Only the first matching row is read. If the supplier has no row, every property keeps its
    ''' default, and the object is still returned as an existing child. Its next save therefore goes
    ''' through Child_Update. The merge procedure then receives the supplier Id either way.
    ''' </summary>
    Protected Sub Child_Fetch(parentId As Integer)
        Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The table and column names are fixed literals. Only the supplier Id travels as a
                ' parameter.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierId", "[cr].[BankAccount]", "SupplierId")
                cmd.Parameters.AddWithValue("SupplierId", parentId)
                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If dr.Read Then
                            LoadProperty(_BankNameProperty, .GetString("BankName"))
                            LoadProperty(_BranchNameProperty, .GetString("BranchName"))
                            LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                            LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                            LoadProperty(_AccountNameProperty, .GetString("AccountName"))
                            LoadProperty(_PayeeReferenceProperty, .GetString("PayeeReference"))
                            LoadProperty(_IBANProperty, .GetString("IBAN"))
                            LoadProperty(_SWIFTProperty, .GetString("SWIFT"))
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

    Protected Sub Child_Insert(ByVal parent As Supplier)
        DoInsertUpdate(parent)
    End Sub

    Protected Sub Child_Update(ByVal parent As Supplier)
        DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Deleting is always refused. Removing this child and saving the parent raises this exception
    ''' rather than removing the row.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
        Throw New InvalidProgramException("Cannot delete a bank record")
    End Sub

    Private Sub DoInsertUpdate(ByVal parent As Supplier)

        Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cr].[mergeBankAccount]"
                ' BypassPropertyChecks lets the getters below read values without the per-property
                ' authorization checks.
                Using BypassPropertyChecks
                    With cmd
                        ' The row key comes from the parent Supplier passed in by the data portal,
                        ' not from this object's own Id.
                        .Parameters.AddWithValue("@SupplierId", parent.Id)
                        .Parameters.AddWithValue("@BankName", BankName)
                        .Parameters.AddWithValue("@BranchName", BranchName)
                        .Parameters.AddWithValue("@BankBranchNumber", BankBranchNumber)
                        .Parameters.AddWithValue("@AccountNumber", AccountNumber)
                        .Parameters.AddWithValue("@AccountName", AccountName)
                        .Parameters.AddWithValue("@PayeeReference", PayeeReference)
                        .Parameters.AddWithValue("@IBAN", IBAN)
                        .Parameters.AddWithValue("@SWIFT", SWIFT)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

#Region "ICloneAsNew Support"

    Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
        ' MarkNew is called first, so the next save of the copy runs Child_Insert rather than
        ' Child_Update.
        MarkNew()
        ' SetProperty, unlike LoadProperty in Child_Create, runs the property's rules and marks
        ' the object dirty. The blanked fields are therefore re-validated, and the copy carries a
        ' fresh Id but no bank details.
        SetProperty(_IdProperty, GetNextId)
        SetProperty(_AccountNameProperty, String.Empty)
        SetProperty(_AccountNumberProperty, String.Empty)
        SetProperty(_BankNameProperty, String.Empty)
        SetProperty(_BankBranchNumberProperty, String.Empty)
        SetProperty(_BranchNameProperty, String.Empty)
        SetProperty(_PayeeReferenceProperty, String.Empty)
        SetProperty(_SWIFTProperty, String.Empty)
        SetProperty(_IBANProperty, String.Empty)
    End Sub

#End Region

End Class
End Namespace
