' Loads import-file rows into AccountImport objects in parallel, mapping each selected column onto
' the matching account and recording bad values against it. DataPortal_Fetch reads lookup lists
' once, then for each row fetches the account by its code and pushes values through the column
' mappings, translating lookup-coded fields first. CurrencyDetail and AccountTypeDetail keep
' per-list caches of detail objects, locked on the list because callers may run concurrently.
#Region " Imports "

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions.StringExtensions
Imports CoreData = Calvefen.Vision.Platform.Core.Data

#End Region

Namespace Import

  <Serializable()> _
  Public Class AccountImportList
    Inherits CalvefenBusinessListBase(Of AccountImportList, AccountImport)

#Region " Constructor "

    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Keyed by id and filled on first request; guarded by SyncLock Me.
    ''' </summary>
    Private _CurrencyDetails As New Dictionary(Of Integer, CurrencyDetailInfo)
    Private _AccountTypeDetails As New Dictionary(Of Integer, AccountTypeDetailInfo)

    ''' <summary>
    ''' Fetches a currency's detail once and returns the cached object thereafter; the lock keeps
    ''' the check-and-add atomic across parallel callers.
    ''' </summary>
    Public Function CurrencyDetail(Id As Integer) As CurrencyDetailInfo
      SyncLock Me
        If Not _CurrencyDetails.ContainsKey(Id) Then
          _CurrencyDetails.Add(Id, CurrencyDetailInfo.GetObject(Id))
        End If
        Return _CurrencyDetails(Id)
      End SyncLock
    End Function

    Public Function AccountTypeDetail(Id As Integer) As AccountTypeDetailInfo
      SyncLock Me
        If Not _AccountTypeDetails.ContainsKey(Id) Then
          _AccountTypeDetails.Add(Id, AccountTypeDetailInfo.GetObject(Id))
        End If

        Return _AccountTypeDetails(Id)
      End SyncLock
    End Function

    Private Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
      Using CoreData.ConnectionManager.GetCompanyManager(CoreData.ConnectionManager.ConnectionType.Platform)

        ' List-changed notifications are off while rows are added from several threads and
        ' restored after the loop.
        Me.RaiseListChangedEvents = False

        ' Column holding the account code; First throws if no mapping targets Code.
        Dim acCol As String = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn

        ' Lookup lists are loaded once before the parallel loop and shared across rows.
        Dim sc As List(Of SortCodeLookupInfo) = SortCodeLookupInfoList.GetList.Where(Function(o) o.AccountActive).ToList()
        Dim an As List(Of AnalysisCodeLookupInfo) = AnalysisCodeLookupInfoList.GetList.Where(Function(o) o.AccountsActive).ToList()
        Dim tx As Common.TaxCodeLookupInfoList = Common.TaxCodeLookupInfoList.GetList
        Dim cu As CurrencyLookupInfoList = CurrencyLookupInfoList.GetList

        Parallel.ForEach(criteria.Data.AsEnumerable(), New ParallelOptions() With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager.CM.MaxParallelDup},
            Sub(item As DataRow)

              Dim acCode As String = Convert.ToString(item(acCol))

              ' Skips blank codes and any row whose code equals the column name, such as a
              ' repeated header row.
              If Not String.IsNullOrWhiteSpace(acCode) AndAlso Not acCol.ToString().Equals(acCode) Then

                Dim acc As AccountImport = AccountImport.GetAccount(acCode)

                ' When only updates are allowed, codes that produce a new account are dropped
                ' before being added.
                If Not (acc.IsNew() AndAlso criteria.UpdateOnly) Then

                  ' Every mapping failure for this row is logged against the account's
                  ' InvalidValues keyed by property.
                  Dim addInvalidValue As Action(Of String, String) = AddressOf acc.InvalidValues.Add

                  AddAsync(acc)
                  For Each m As ImportColumnMapping In criteria.Mappings.SelectedMappings
                    If Not String.IsNullOrWhiteSpace(m.FileColumn) Then
                      If Not item(m.FileColumn) Is Nothing Then
                        Dim val As String = Convert.ToString(item(m.FileColumn))
                        Dim original As String = val
                        Try
                          Select Case m.ImportClassProperty.ToFieldName

                            Case "SortCode"
                              val = ImportBase.MapValue(sc, val, addInvalidValue, m.ImportClassProperty)
                              ' A blank mapped value skips this mapping, leaving the property
                              ' unset; Continue For moves to the next mapping.
                              If String.IsNullOrWhiteSpace(val) Then
                                Continue For
                              End If
                            Case "AnalysisCode"
                              val = ImportBase.MapValue(an, val, addInvalidValue, m.ImportClassProperty)
                              If String.IsNullOrWhiteSpace(val) Then
                                Continue For
                              End If
                            Case "TaxCode"
                              val = ImportBase.MapValue(tx, val, addInvalidValue, m.ImportClassProperty)
                              If String.IsNullOrWhiteSpace(val) Then
                                Continue For
                              End If
                            Case "BankAccountCurrencyCode"
                              val = ImportBase.MapValue(cu, val, addInvalidValue, m.ImportClassProperty)
                              If String.IsNullOrWhiteSpace(val) Then
                                Continue For
                              End If
                            Case "BankAccountForeignCurrencyValuation"
                              val = ProcessForeignCurrencyValuation(val)
                          End Select
                          ' Any exception while mapping or setting is caught and stored as an
                          ' invalid value, so one bad cell does not stop the row.
                          m.SetValue(Of AccountImport)(acc, val, original, addInvalidValue, m.ImportClassProperty)
                        Catch ex As System.Exception
                          acc.InvalidValues.Add(m.ImportClassProperty, ex.Message)
                        End Try

                      End If

                    End If

                  Next m

                End If

              End If

            End Sub)

        Me.RaiseListChangedEvents = True

      End Using
    End Sub

    ''' <summary>
    ''' Spaces are removed and the result must match a member name exactly (case-sensitive),
    ''' otherwise NotApplicable is used; "Not Applicable" becomes "NotApplicable" before being
    ''' turned into its friendly name.
    ''' </summary>
    Private Function ProcessForeignCurrencyValuation(tmpValue As String) As String
      Dim val As String = tmpValue
      If Not val Is Nothing Then
        val = val.Replace(" ", "")
      End If
      If val Is Nothing OrElse Not [Enum].IsDefined(GetType(AccountImport.CurrencyValuationMethod), val) Then
        val = [Enum].GetName(GetType(AccountImport.CurrencyValuationMethod), AccountImport.CurrencyValuationMethod.NotApplicable)
      End If
      Return val.ToFriendlyName()
    End Function

#End Region

  End Class

End Namespace
