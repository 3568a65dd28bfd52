' Builds the purchase list for a transaction import from its XML files. Child_Fetch loads each
' file and reads its date format. CreateInvoices and, optionally, CreateCredits then group
' TRANSACTION elements by invoice number. Each group becomes one Purchase, and groups that yield
' no lines are dropped. The GetInvalid* functions merge each purchase's invalid values into
' distinct sets for reporting.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace RENBEVIK

  <Serializable()>
  Public NotInheritable Class PurchaseList
    Inherits CalvefenBusinessListBase(Of PurchaseList, Purchase)

#Region " Properties "

    ''' <summary>
    ''' Returns Nothing when the parent is missing or is not a TransactionImport.
    ''' </summary>
    Public ReadOnly Property RootParent As TransactionImport
      Get
        Return TryCast(Parent, TransactionImport)
      End Get
    End Property

    Public Function GetInvalidDates() As IEnumerable(Of String)
      ' An empty string marks a valid date, so only non-empty values are kept, with duplicates
      ' removed.
      Return (From obj In Me Where obj.GetInvalidDate <> "" Select obj.GetInvalidDate()).Distinct()
    End Function

    Public Function GetInvalidTransactionNumbers() As IEnumerable(Of String)
      Return (From obj In Me Where obj.GetInvalidTransactionNumber <> "" Select obj.GetInvalidTransactionNumber).Distinct()
    End Function

    Public Function GetInvalidAccounts() As IEnumerable(Of String)
      Dim invalidAccounts As IEnumerable(Of String) = New List(Of String)
      ' Starts from an empty list, so an empty purchase list gives an empty result. Union also
      ' removes duplicates across purchases.
      Me.ToList().ForEach(Sub(obj) invalidAccounts = invalidAccounts.Union(obj.GetInvalidAccounts()))
      Return invalidAccounts
    End Function

    Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
      Dim invalidTaxCodes As IEnumerable(Of String) = New List(Of String)
      Me.ToList().ForEach(Sub(obj) invalidTaxCodes = invalidTaxCodes.Union(obj.GetInvalidTaxCodes()))
      Return invalidTaxCodes
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only through the data portal via GetList.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Fetch "

    Friend Shared Function GetList(Import As TransactionImport) As PurchaseList
      Return DataPortal.FetchChild(Of PurchaseList)(Import)
    End Function

    Private Sub Child_Fetch(Import As TransactionImport)


      ' When purchase import is off, or no suppliers are enabled, the list is left empty.
      If Import.Defaults.ImportPurchaseTransactions Then
        'If there is no suppler to enable import then there is nothing to import
        If Not Import.Defaults.IncludeAllSuppliers AndAlso Import.Defaults.SelectedSuppliers.Count = 0 Then Exit Sub


        ' Change notifications are suppressed while purchases are added in bulk. They are restored
        ' after the rule check.
        RaiseListChangedEvents = False
        For Each File As File In Import.FilesToImport
          Dim document = XDocument.Load(File.File)
          ' Converts the file's format into a .NET pattern. For example, "DD/MM/CCYY" is
          ' lowercased to "dd/mm/ccyy", then becomes "dd/mm/yyyy", then "dd/MM/yyyy". A missing
          ' HOFILE element or DATE_FORMAT attribute yields Nothing.
          Dim dateFormat As String = document.<HOFILE>?.@DATE_FORMAT?.Trim.ToLower().Replace("c", "y").Replace("m", "M")

          CreateInvoices(Import, document, dateFormat)

          If Import.Defaults.IncludePurchaseCredits Then
            CreateCredits(Import, document, dateFormat)
          End If

        Next

        ' The TransactionNumber rule is rechecked once purchases from every file are in the list.
        Me.ToList().ForEach(Sub(obj) obj.CheckRules("TransactionNumber"))
        RaiseListChangedEvents = True
      End If


    End Sub

    Private Sub CreateInvoices(Import As TransactionImport, document As XDocument, dateFormat As String)
      Dim groupedTransactions As IEnumerable(Of IGrouping(Of String, XElement))
      If Import.Defaults.IncludeAllSuppliers Then
        ' Invoice rows carry the ISDI0011 code. Ordering compares inv_dt as text, and groups
        ' appear in order of their first row. Supplier ids are matched trimmed and uppercased.
        groupedTransactions = document.<HOFILE>.<TRANSACTION> _
                               .Where(Function(obj) obj.@appn_cd = "ISDI0011") _
                               .OrderBy(Function(obj) obj.@inv_dt) _
                               .GroupBy(Function(obj) obj.@inv_no)
      Else
        'Check if there are any purchase invoices for the selected suppliers. Purchase invoices from ISDI0011.
        groupedTransactions = document.<HOFILE>.<TRANSACTION> _
                               .Where(Function(obj) obj.@appn_cd = "ISDI0011" _
                                        AndAlso Import.Defaults.SelectedSuppliers.Any(Function(obj1) obj1.Trim.ToUpper = obj.@sup_id?.Trim.ToUpper)) _
                               .OrderBy(Function(obj) obj.@inv_dt) _
                               .GroupBy(Function(obj) obj.@inv_no)
      End If

      For Each element In groupedTransactions
        Dim purchase As Purchase = Purchase.GetObject(Import, element, dateFormat, False)
        ' Groups that produce no lines are not added.
        If purchase.Lines.Count > 0 Then Me.Add(purchase)
      Next
    End Sub

    Private Sub CreateCredits(Import As TransactionImport, document As XDocument, dateFormat As String)
      Dim groupedTransactions As IEnumerable(Of IGrouping(Of String, XElement))

      If Import.Defaults.IncludeAllSuppliers Then
        ' Same selection as invoices, but credits carry the ISDO0011 code.
        groupedTransactions = document.<HOFILE>.<TRANSACTION> _
                               .Where(Function(obj) obj.@appn_cd = "ISDO0011") _
                               .OrderBy(Function(obj) obj.@inv_dt) _
                               .GroupBy(Function(obj) obj.@inv_no)
      Else
        'Check if there are any purchase credits for the selected suppliers. Purchase credits from ISDO0011.
        groupedTransactions = document.<HOFILE>.<TRANSACTION> _
                               .Where(Function(obj) obj.@appn_cd = "ISDO0011" _
                                        AndAlso Import.Defaults.SelectedSuppliers.Any(Function(obj1) obj1.Trim.ToUpper = obj.@sup_id?.Trim.ToUpper)) _
                               .OrderBy(Function(obj) obj.@inv_dt) _
                               .GroupBy(Function(obj) obj.@inv_no)
      End If

      For Each element In groupedTransactions
        ' The final argument True builds the group as a credit rather than an invoice.
        Dim purchaseCredit = Purchase.GetObject(Import, element, dateFormat, True)
        If purchaseCredit.Lines.Count > 0 Then Me.Add(purchaseCredit)
      Next
    End Sub

#End Region

  End Class

End Namespace
