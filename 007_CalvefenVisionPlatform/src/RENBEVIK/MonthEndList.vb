' Builds the month-end journals for a transaction import. Each import file is read as XML, its
' TRANSACTION elements are picked out by application code, and each group or element is handed to
' a MonthEnd factory method. The list is loaded as a child through GetList, and Child_Fetch does
' nothing unless the import defaults enable month-end journals. After loading, the Get... methods
' collect the distinct problem values that each journal reports.
Imports System.ComponentModel
Imports Csla

Namespace RENBEVIK
  <Serializable>
  Public Class MonthEndList
    Inherits CalvefenBusinessListBase(Of MonthEndList, MonthEnd)

    Private Sub New()
      ' Require use of factory methods
    End Sub

#Region " Root List Properties "

    ''' <summary>
    ''' Returns Nothing when the list's parent is not a TransactionImport.
    ''' </summary>
    Public Shadows ReadOnly Property RootParent As TransactionImport
      Get
        Return TryCast(Parent, TransactionImport)
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The data portal child fetch calls Child_Fetch with this same import.
    ''' </summary>
    Friend Shared Function GetList(Import As TransactionImport) As MonthEndList
      Return DataPortal.FetchChild(Of MonthEndList)(Import)
    End Function

#End Region

#Region " Data Access "

    Private Shadows Sub Child_Fetch(Import As TransactionImport)
      If Import.Defaults.ImportMonthEndJournals Then
        ' List change events stay off during the bulk adds and are switched back on once every
        ' file has been processed.
        RaiseListChangedEvents = False

        For Each f In Import.FilesToImport
          Dim doc = XDocument.Load(f.File)

          ' The file's DATE_FORMAT is lowercased, then every c becomes y and every m becomes M, so
          ' "CCYYMMDD" becomes "yyyyMMdd". A missing HOFILE or attribute leaves the format
          ' Nothing.
          Dim DateFormat = doc.Elements("HOFILE")?.@DATE_FORMAT?.Trim.ToLower.Replace("c", "y").Replace("m", "M")

          ' Transactions are grouped by their eom_dt attribute, and each group becomes one
          ' inventory journal.
          Dim inventoryJournals = doc.Elements("HOFILE").Elements("TRANSACTION").Where(Function(obj) obj.@appn_cd = "ISMF0610").GroupBy(Function(obj) obj.@eom_dt)

          ' Transactions are grouped by dt_qcr_end, and each group is passed with the file's date
          ' format to build one journal.
          Dim controllableCostsJournals = doc.Elements("HOFILE").Elements("TRANSACTION").Where(Function(obj) obj.@appn_cd = "INMA1403").GroupBy(Function(obj) obj.@dt_qcr_end)

          ' These elements are not grouped. Each one yields its own journal from its store number
          ' and its CRWPRJDTLS children.
          Dim labourProjectionInformation = doc.Elements("HOFILE").Elements("TRANSACTION").Where(Function(obj) obj.@appn_cd = "CRWPRJ03")

          ' Both variants are added, the second built with the flag True, but only when the
          ' variant built with False has lines.
          For Each journal In inventoryJournals
            Dim meJournal = MonthEnd.GetInventoryJournal(Import, journal, False)
            If meJournal.Lines.Count > 0 Then
              Me.Add(meJournal)
              Me.Add(MonthEnd.GetInventoryJournal(Import, journal, True))
            End If
          Next

          For Each element In labourProjectionInformation
            Dim e = element.Elements("CRWPRJDTLS")
            Dim infojournal = MonthEnd.GetLabourProjectionJournal(Import,
                                                                  element.@str_no,
                                                                  e,
                                                                  DateFormat, False)

            If infojournal.Lines.Count > 0 Then
              Me.Add(infojournal)
              Me.Add(MonthEnd.GetLabourProjectionJournal(Import,
                                                         element.@str_no,
                                                         e,
                                                         DateFormat, True))
            End If
          Next

          ' Each group gives a single journal, and a journal with no lines is dropped.
          For Each journal In controllableCostsJournals
            Dim meJournal = MonthEnd.GetWastageAndPromoJournal(Import, journal, DateFormat)
            If meJournal.Lines.Count > 0 Then
              Me.Add(meJournal)
            End If
          Next

        Next

        ' Once every file is loaded, each journal's TransactionNumber rules run again while change
        ' events are still off.
        ToList.ForEach(Sub(obj) obj.CheckRules("TransactionNumber"))

        RaiseListChangedEvents = True
      End If

    End Sub

#End Region

    ''' <summary>
    ''' Blank results are skipped, so only journals that report a value contribute, and each value
    ''' appears once.
    ''' </summary>
    Public Function GetInvalidDates() As IEnumerable(Of String)
      Return (From obj In Me
              Where obj.GetInvalidDate <> ""
              Select obj.GetInvalidDate).Distinct
    End Function

    Public Function GetInvalidJournalNumbers() As IEnumerable(Of String)
      Return (From obj In Me
          Where obj.GetInvalidJournalNumber <> ""
          Select obj.GetInvalidJournalNumber).Distinct
    End Function

    Public Function GetInvalidAccounts() As IEnumerable(Of String)
      Dim ia As IEnumerable(Of String) = New List(Of String)
      ' Union keeps the accumulated set distinct as each journal's values are merged. An empty
      ' list returns an empty sequence.
      ToList.ForEach(Sub(obj) ia = ia.Union(obj.GetInvalidAccounts))
      Return ia
    End Function

    Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
      Dim itc As IEnumerable(Of String) = New List(Of String)
      ToList.ForEach(Sub(obj) itc = itc.Union(obj.GetInvalidTaxCodes))
      Return itc
    End Function

  End Class
End Namespace
