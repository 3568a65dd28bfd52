' BankAccount holds a customer's single bank record, which is found by customer id alone.
' GetObject creates a blank record when the parent id is zero or less and fetches otherwise. The
' fetch loads only the text fields, never Id. Saves go through one merge stored procedure keyed by
' the customer id, and no id is read back. Deleting the record always throws. CloneAsNew blanks
' every field for a fresh record.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

''' <summary>
''' Editable child of a Customer. The save methods take that Customer as their parent argument.
''' </summary>
<Serializable()>
Public Class BankAccount

    Inherits CalvefenGeneralBusinessBase(Of BankAccount)
    Implements IBankAccount
    Implements ICloneAsNew


#Region " Business Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Id is set from GetNextId only on create and clone. Child_Fetch does not load it, so a
    ''' fetched account reports 0. DoInsertUpdate does not send it, because the row is identified by
    ''' the customer id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(e) e.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property


    Private Shared ReadOnly _BankNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.BankName)
    <StringLength(50)>
    Public Property BankName As String Implements IBankAccount.BankName
        Get
            Return GetProperty(_BankNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BankNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BranchNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.BranchName)
    <StringLength(50)>
    Public Property BranchName As String Implements IBankAccount.BranchName
        Get
            Return GetProperty(_BranchNameProperty)
        End Get
        Set(value As String)
            SetProperty(_BranchNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.BankBranchNumber)
    <StringLength(25)>
    Public Property BankBranchNumber As String Implements IBankAccount.BankBranchNumber
        Get
            Return GetProperty(_BankBranchNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_BankBranchNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.AccountNumber)
    ''' <summary>
    ''' Besides the 25-character limit, the value must match the shared AccountNumber pattern.
    ''' </summary>
    <StringLength(25)>
    <RegularExpression(RegExPatterns.AccountNumber)>
    Public Property AccountNumber As String Implements IBankAccount.AccountNumber
        Get
            Return GetProperty(_AccountNumberProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.AccountName)
    <StringLength(50)>
    Public Property AccountName As String Implements IBankAccount.AccountName
        Get
            Return GetProperty(_AccountNameProperty)
        End Get
        Set(value As String)
            SetProperty(_AccountNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.PayeeReference)
    <StringLength(50)>
    Public Property PayeeReference As String
        Get
            Return GetProperty(_PayeeReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_PayeeReferenceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IBANProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.IBAN)
    <StringLength(34)>
    Public Property IBAN As String
        Get
            Return GetProperty(_IBANProperty)
        End Get
        Set(value As String)
            SetProperty(_IBANProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SWIFTProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(e) e.SWIFT)
    <StringLength(11)>
    Public Property SWIFT As String
        Get
            Return GetProperty(_SWIFTProperty)
        End Get
        Set(value As String)
            SetProperty(_SWIFTProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' CheckBSB runs at priority 10. The IBAN and SWIFT checks run at -1, ahead of both priority-0
    ''' rules and the branch-number rule.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of BankAccount)(AddressOf CommonRules.CheckBSB, _BankBranchNumberProperty, 10)

        ' iban & swift
        ValidationRules.AddRule(AddressOf CountryRules.ValidIBAN, _IBANProperty, -1)
        ValidationRules.AddRule(AddressOf CountryRules.ValidSWIFT, _SWIFTProperty, -1)
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Instances come only from GetObject through the data portal. Unlike Address, IEditableObject
    ''' support is left on.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' A parent id of zero or less means no stored row can exist yet, so a blank record is created.
    ''' For example, 0 gives CreateChild(), while 42 gives FetchChild(42).
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer) As BankAccount

        If parentId <= 0 Then
            Return DataPortal.CreateChild(Of BankAccount)()
        Else
            Return DataPortal.FetchChild(Of BankAccount)(parentId)
        End If

    End Function

    ''' <summary>
    ''' Only the id is set, and the text fields start with their defaults.
    ''' </summary>
    Private Sub Child_Create()

        LoadProperty(_IdProperty, GetNextId)
        MyBase.Child_Create()

    End Sub

    ''' <summary>
    ''' Only the first row for the customer is read. With no row, every field keeps its default and
    ''' the object still counts as fetched, so its save goes through Child_Update. Unlike Address,
    ''' no rules are checked after loading.
    ''' </summary>
    Protected Overloads Sub Child_Fetch(ByVal parentId As Integer)

        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId",
                                                "[dr].[BankAccount]",
                                                "CustomerId")
                cmd.Parameters.AddWithValue("CustomerId", parentId)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    With dr
                        If dr.Read Then
                            LoadProperty(_BankNameProperty, dr.GetString("BankName"))
                            LoadProperty(_BranchNameProperty, dr.GetString("BranchName"))
                            LoadProperty(_BankBranchNumberProperty, dr.GetString("BankBranchNumber"))
                            LoadProperty(_AccountNumberProperty, dr.GetString("AccountNumber"))
                            LoadProperty(_AccountNameProperty, dr.GetString("AccountName"))
                            LoadProperty(_PayeeReferenceProperty, dr.GetString("PayeeReference"))
                            LoadProperty(_IBANProperty, dr.GetString("IBAN"))
                            LoadProperty(_SWIFTProperty, dr.GetString("SWIFT"))
                        End If
                    End With
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share the merge path, so a fetched record with no stored row is still
    ''' written on save.
    ''' </summary>
    Protected Overloads Sub Child_Insert(parent As Customer)

        DoInsertUpdate(parent)

    End Sub

    Protected Overloads Sub Child_Update(parent As Customer)

        DoInsertUpdate(parent)

    End Sub

    ''' <summary>
    ''' Always throws, so removing the bank record from its parent and saving fails instead of
    ''' deleting it.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()

        Throw New InvalidProgramException("Cannot delete a bank record")

    End Sub

    Private Sub DoInsertUpdate(parent As Customer)
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[mergeBankAccount]"

                Using BypassPropertyChecks
                    With cmd
                        .Parameters.AddWithValue("@CustomerId", parent.Id)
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

    ''' <summary>
    ''' Marks the object new with a fresh id, then clears every text field. SetProperty is used
    ''' rather than LoadProperty, so each clear runs its rules and marks the field changed. Unlike
    ''' Address, a clone carries none of the source's details.
    ''' </summary>
    Private Sub BankAccount_ICloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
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

End Class
End Namespace
