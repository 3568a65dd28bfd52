' Builds a CSLA child list of petty cash journals from the XML files queued on a
' TransactionImport, one journal per business date found in each file. Child_Fetch does the
' loading and hands each date's transaction elements, plus the file's normalised date format, to
' PettyCash.GetObject. The GetInvalid functions then gather each journal's problem values into
' distinct lists for reporting.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace RENBEVIK

  <Serializable()>
  Public Class PettyCashList
    Inherits Core.CalvefenBusinessListBase(Of PettyCashList, PettyCash)

#Region " Parent "

    Public Shadows ReadOnly Property RootParent() As TransactionImport
      Get
        ' TryCast yields Nothing when there is no parent or it is another type.
        Return TryCast(Parent, TransactionImport)
      End Get
    End Property

    Public Function GetInvalidDates() As IEnumerable(Of String)
      ' Blank strings mark valid journals and are skipped; Distinct reports a shared bad date
      ' once.
      Return Me.Where(Function(obj) obj.GetInvalidDate <> String.Empty).Select(Function(obj) obj.GetInvalidDate).Distinct()
    End Function

    Public Function GetInvalidJournalNumbers() As IEnumerable(Of String)
      Return Me.Where(Function(obj) obj.GetInvalidJournalNumber <> String.Empty).Select(Function(obj) obj.GetInvalidJournalNumber).Distinct()
    End Function

    Public Function GetInvalidAccounts() As IEnumerable(Of String)
      Dim _Temp As IEnumerable(Of String) = New List(Of String)
      ' Union drops duplicates as each journal's values are merged; an empty list returns an empty
      ' sequence.
      Me.ToList.ForEach(Sub(obj) _Temp = _Temp.Union(obj.GetInvalidAccounts))
      Return _Temp
    End Function

    Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
      Dim _Temp As IEnumerable(Of String) = New List(Of String)
      Me.ToList.ForEach(Sub(obj) _Temp = _Temp.Union(obj.GetInvalidTaxCodes))
      Return _Temp
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    Friend Shared Function GetList(ByVal Import As TransactionImport) As PettyCashList
      Return DataPortal.FetchChild(Of PettyCashList)(Import)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal Import As TransactionImport)
      ' With this default off, the list stays empty.
      If Not Import.Defaults.ImportPettyCashJournals Then Return

      ' Silences change notifications during the bulk load; re-enabled once loading ends.
      Me.RaiseListChangedEvents = False

      Dim _Docs As XDocument
      Dim _DateFormat As String

      For Each _File As File In Import.FilesToImport
        _Docs = XDocument.Load(_File.File)
        ' For example "DD/MM/CCYY" becomes "dd/mm/yyyy", then "dd/MM/yyyy".
        _DateFormat = _Docs.<HOFILE>?.@DATE_FORMAT?.Trim.ToLower.Replace("c", "y").Replace("m", "M")
        Dim _Elements As IEnumerable(Of IGrouping(Of String, XElement)) = _Docs.<HOFILE>.<TRANSACTION>.Where(Function(obj) obj.@appn_cd = "PTYCSH02").GroupBy(Function(obj) obj.@str_busn_dt)
        For Each _Grp As IGrouping(Of String, XElement) In _Elements
          Dim _Journal As PettyCash = PettyCash.GetObject(Import, _Grp, _DateFormat)
          ' Groups that produced no lines are discarded.
          If _Journal.Lines.Count > 0 Then
            Me.Add(_Journal)
          End If
        Next
      Next

      ' Runs once every file is loaded, so the rule sees the complete list.
      Me.ToList.ForEach(Sub(obj) obj.CheckRules("TransactionNumber"))

      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
