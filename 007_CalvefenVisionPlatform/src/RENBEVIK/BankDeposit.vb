' Builds a bank deposit journal from two XML elements of one deposit record. The first element
' supplies the store number and pickup date, which form the transaction number and description.
' The second supplies the cash and cheque totals, and each nonzero total becomes a balanced pair
' of lines between the store's bank and bag control accounts. A validation rule rejects a
' transaction number that a sibling in the same parent list already uses.
Imports System.Xml.Linq
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Validation

Namespace RENBEVIK
#Region " BankDeposit "

<Serializable()> _
Public NotInheritable Class BankDeposit
    Inherits JournalBase(Of BankDeposit)
#Region "Base Property Overloads"

    Protected Overrides ReadOnly Property RootParent As TransactionImport
        Get
            ' Resolves through the owning BankDepositList; gives Nothing when the journal is not
            ' held in such a list.
            Return TryCast(Parent, BankDepositList)?.RootParent
        End Get
    End Property

    Public Overloads Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region 'Base Property Overloads

#Region " Properties "


#End Region 'Properties


#Region " Validation Rules "
    Protected Overloads Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        With ValidationRules
            .AddRule(Of BankDeposit)(AddressOf ValidTransactionNumber, "TransactionNumber")
        End With
    End Sub
    ''' <summary>
    ''' Passes when there is no parent, so a detached journal is never flagged as a duplicate.
    ''' </summary>
    Private Shared Function ValidTransactionNumber(target As BankDeposit, e As RuleArgs) As Boolean
        If target.Parent IsNot Nothing Then
            With CType(target.Parent, BankDepositList)
                ' Excludes the journal itself through Equals, so only a second sibling with the
                ' same number fails the rule.
                If .Any(Function(obj) obj.TransactionNumber = target.TransactionNumber AndAlso Not obj.Equals(target)) Then
                    e.Description = $"A transaction with '{target.TransactionNumber}' ready to be imported in this import is duplicated"
                    Return False
                End If
            End With
        End If
        Return True
    End Function

#End Region 'Validation Rules

#Region " Factory Methods "

    Public Shared Function GetObject(Import As TransactionImport, DepositPart1 As XElement, DepositPart2 As XElement, DateFormat As String) As BankDeposit
        Return DataPortal.CreateChild(Of BankDeposit)(Import, DepositPart1, DepositPart2, DateFormat)
    End Function

    Private Sub New()
        ' Require use of Factory method.
    End Sub

#End Region 'Factory Methods

#Region " Data Access "

    Private Overloads Sub Child_Create(Import As TransactionImport, DepositPart1 As XElement, DepositPart2 As XElement, DateFormat As String)
        ' The base Child_Create must run first, because AddDeposits reads the StoreNo and
        ' TransactionNumber it sets. The number uses the raw pickup_dt text, so store 12 gives
        ' "BDJNL-12-" followed by that text. ParseExact uses the current culture and throws if the
        ' text does not match DateFormat.
        Child_Create(DepositPart1.@str_no, DateTime.ParseExact(DepositPart1.@pickup_dt, DateFormat, Nothing), $"BDJNL-{DepositPart1.@str_no}-{DepositPart1.@pickup_dt}", $"Bank Deposits for store: {DepositPart1.@str_no} on {DateTime.ParseExact(DepositPart1.@pickup_dt, DateFormat, Nothing):d}")
        AddDeposits(Import, DepositPart1, DepositPart2)
    End Sub


    Friend Sub AddDeposits(Import As TransactionImport, DepositPart1 As XElement, DepositPart2 As XElement)
        ' Decimal.Parse uses the current culture and throws on a missing or malformed total, which
        ' aborts creation of the child.
        Dim cshAmount As Decimal = Decimal.Parse(DepositPart2.@csh_amt_tot)
        Dim chqAmount As Decimal = Decimal.Parse(DepositPart2.@chq_amt_tot)

        ' Both account numbers come from the store map keyed by this journal's StoreNo.
        With Import.Defaults.StoreMaps.Store(StoreNo)
            If cshAmount <> 0 Then
                ' Each pair nets to zero: a cash total of 150.00 posts +150.00 to the bank account
                ' and -150.00 to bag control.
                Me.Lines.Add(JournalLine.GetObject(.BankAccount, Me.TransactionNumber, $"Store: {StoreNo}, Cash Pickup", cshAmount))
                Me.Lines.Add(JournalLine.GetObject(.BagControlAccount, Me.TransactionNumber, $"Store: {StoreNo}, Cash Pickup", -cshAmount))
            End If

            ' Zero totals add no lines, so a deposit with both totals zero yields a journal with
            ' no lines.
            If chqAmount <> 0 Then
                Me.Lines.Add(JournalLine.GetObject(.BankAccount, Me.TransactionNumber, $"Store: {StoreNo}, Cheque Pickup", chqAmount))
                Me.Lines.Add(JournalLine.GetObject(.BagControlAccount, Me.TransactionNumber, $"Store: {StoreNo}, Cheque Pickup", -chqAmount))
            End If
        End With
    End Sub

#End Region 'Data Access

End Class

#End Region 'BankDeposit

End Namespace
