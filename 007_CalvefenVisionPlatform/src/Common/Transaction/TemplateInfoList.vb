' Fetches, asynchronously, the templates for a ledger, optionally narrowed to one account.
' GetListAsync packs both values into the private Criteria class and starts DataPortal.BeginFetch.
' The portal runs DataPortal_Fetch, which calls a stored procedure and turns each row into a
' TemplateInfo. It then delivers the finished list or the error to the caller's callback.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Transaction

  <Serializable()>
  Public Class TemplateInfoList
    Inherits CalvefenReadOnlyListBase(Of TemplateInfoList, TemplateInfo)

#Region " Business Methods "

#End Region

#Region " Constructors "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Returns at once; the result arrives only through the callback, so callers must not expect
    ''' the list when this method returns.
    ''' </summary>
    Public Shared Sub GetListAsync(ledger As LedgerType, accountId As Integer?, callback As EventHandler(Of DataPortalResult(Of TemplateInfoList)))
      DataPortal.BeginFetch(Of TemplateInfoList)(New Criteria(ledger, accountId), callback)
    End Sub

    ''' <summary>
    ''' The data portal selects this overload because its parameter type matches the Criteria
    ''' instance passed to BeginFetch.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As Criteria)
      IsReadOnly = False
      RaiseListChangedEvents = False
      Using cn = DirectCast(ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform), ConnectionManager(Of SqlClient.SqlConnection))
        Using cm = cn.Connection.CreateCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[cm].[getTemplateInfo]"
          cm.Parameters.AddWithValue("@LedgerType", criteria.Ledger)
          ' A missing account id is sent as DBNull, so the procedure receives SQL NULL rather than
          ' a number.
          cm.Parameters.AddWithValue("@AccountId", IIf(criteria.AccountId.HasValue, criteria.AccountId, DBNull.Value))
          Using sdr As New ExtendedSafeDataReader(cm.ExecuteReader)
            While sdr.Read
              Add(TemplateInfo.GetObject(sdr))
            End While
          End Using
        End Using
      End Using
      ' Notifications and the read-only lock are restored only after all rows have been added,
      ' matching the unlock at the start.
      RaiseListChangedEvents = True
      IsReadOnly = True
    End Sub

#End Region

#Region " Nested Classes "

    ''' <summary>
    ''' Serializable so that the portal can carry it to a remote data portal server; it holds the
    ''' two fetch filters.
    ''' </summary>
    <Serializable()>
    Private Class Criteria
      Inherits CriteriaBase

      Private _ledger As LedgerType
      Private _accountId As Integer?

      ''' <summary>
      ''' Gets the ledger code (debtors or creditors).
      ''' </summary>
      ''' <value>Ledger indicator (Debtor/Creditor/All).</value>
      ''' <returns>The current Ledger indicator.</returns>
      Public ReadOnly Property Ledger As LedgerType
        Get
          Return _ledger
        End Get
      End Property

      Public ReadOnly Property AccountId As Integer?
        Get
          Return _accountId
        End Get
      End Property

      Friend Sub New(ledger As LedgerType, accountId As Integer?)
        _ledger = ledger
        _accountId = accountId
      End Sub

    End Class

#End Region

  End Class

End Namespace
