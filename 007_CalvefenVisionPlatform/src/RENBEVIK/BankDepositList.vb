' Builds the list of bank deposits from the import's XML files and collects the invalid values its
' deposits report. Child_Fetch pairs header and sales-detail transactions by position. It groups
' consecutive records with the same pickup date into one BankDeposit, then reruns the transaction
' number rules on every deposit. The GetInvalid methods merge the results from all deposits into
' distinct strings, with an empty string meaning the value is valid.
Imports System.ComponentModel
Imports Csla

Namespace RENBEVIK
  <Serializable()> _
  Public Class BankDepositList
    Inherits CalvefenBusinessListBase(Of BankDepositList, BankDeposit)

#Region " Properties "
    Public ReadOnly Property RootParent As TransactionImport
      Get
        ' Returns Nothing when the list has no parent or its parent is not a TransactionImport.
        Return TryCast(Parent, TransactionImport)
      End Get
    End Property
#End Region

#Region " Validation "
    Public Function GetInvalidDates() As IEnumerable(Of String)
      ' Deposits with a valid date return an empty string and are filtered out, and Distinct
      ' collapses deposits that share one bad month into a single entry.
      Return Me.Where(Function(obj) obj.GetInvalidDate() <> "").Select(Function(obj) obj.GetInvalidDate()).Distinct
    End Function
    Public Function GetInvalidJournalNumbers() As IEnumerable(Of String)
      Return Me.Where(Function(obj) obj.GetInvalidJournalNumber() <> "").Select(Function(obj) obj.GetInvalidJournalNumber()).Distinct
    End Function
    Public Function GetInvalidAccounts() As IEnumerable(Of String)
      Dim List As IEnumerable(Of String) = New List(Of String)
      ' Union keeps each account once across all deposits, so an account that is invalid in
      ' several deposits is reported once.
      Me.ToList.ForEach(Sub(obj)
                          List = List.Union(obj.GetInvalidAccounts)
                        End Sub)
      Return List
    End Function

    Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
      Dim List As IEnumerable(Of String) = New List(Of String)
      Me.ToList.ForEach(Sub(obj)
                          List = List.Union(obj.GetInvalidTaxCodes)
                        End Sub)
      Return List
    End Function
#End Region

#Region " Constructor "
    Private Sub New()
      ' prevent direct creation
    End Sub
#End Region

#Region " Factory Methods "
    Friend Shared Function GetList(ByVal Import As TransactionImport) As BankDepositList
      Return DataPortal.FetchChild(Of BankDepositList)(Import)
    End Function
#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal Import As TransactionImport)
      ' Nothing is loaded unless sales journals are imported and the bag deposit option is
      ' Individual or AccrueByDayTotal; otherwise the list stays empty.
      If Import.Defaults.ImportSalesJournals Then
        If Import.Defaults.BagDepositChoice = Defaults.BagDepositOption.Individual OrElse
           Import.Defaults.BagDepositChoice = Defaults.BagDepositOption.AccrueByDayTotal Then
          RaiseListChangedEvents = False
          For Each File As File In Import.FilesToImport
            Dim doc As XDocument = XDocument.Load(File.File)
            ' Turns the file's format into a .NET pattern. DD/MM/CCYY becomes dd/mm/ccyy, then
            ' dd/mm/yyyy, then dd/MM/yyyy, because a lowercase m would mean minutes.
            Dim Date_Format As String = doc.<HOFILE>?.@DATE_FORMAT?.Trim().ToLower().Replace("c", "y").Replace("m", "M")
            Dim BankRecords As List(Of XElement) = doc.<HOFILE>.<TRANSACTION>.Where(Function(obj) obj.@appn_cd = "ARMHDR01").ToList
            Dim SalesDetail As List(Of XElement) = doc.<HOFILE>.<TRANSACTION>.Where(Function(obj) obj.@appn_cd = "ARMTRA01").ToList
            ' Header and detail records are matched by index, so a file with unequal counts cannot
            ' be paired and is rejected.
            If BankRecords.Count <> SalesDetail.Count Then
              Throw New InvalidOperationException("Wrong number of records")
            End If
            Dim Current_SalesDate As String = ""
            Dim Current_Deposit As BankDeposit = Nothing
            For x As Integer = 0 To BankRecords.Count - 1
              ' Records whose cash and cheque totals are both zero are skipped; a missing or
              ' non-numeric total makes Decimal.Parse throw.
              If Decimal.Parse(SalesDetail(x).@csh_amt_tot) <> 0 OrElse Decimal.Parse(SalesDetail(x).@chq_amt_tot) <> 0 Then
                ' Only consecutive records merge, and the date is reset for each file, so pickup
                ' dates A, A, B, A give three deposits.
                If Current_SalesDate <> BankRecords(x).@pickup_dt Then
                  Current_SalesDate = BankRecords(x).@pickup_dt
                  Current_Deposit = BankDeposit.GetObject(Import, BankRecords(x), SalesDetail(x), Date_Format)
                  Me.Add(Current_Deposit)
                Else
                  ' A first record with an empty or missing pickup date compares equal to the
                  ' starting empty string, so it has no deposit to join and is dropped.
                  If Current_Deposit IsNot Nothing Then
                    Current_Deposit.AddDeposits(Import, BankRecords(x), SalesDetail(x))
                  End If
                End If
              End If
            Next
          Next
          Me.ToList.ForEach(Sub(obj) obj.CheckRules("TransactionNumber"))
          RaiseListChangedEvents = True
        End If
      End If
    End Sub

#End Region

  End Class
End Namespace
